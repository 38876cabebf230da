' Packages a PrimingPoint's relative position, prime time, and primer and detonator counts,
' together with its primer and detonator. The primer and detonator are converted through PrimerDP
' and DetonatorDP. LoadFromDataPackage rebuilds a PrimingPoint from such a package through
' PrimingPointFactory.CreateWithDelay. As in PrimerDP, the static constructor checks the license
' first.
Imports System.ComponentModel
Imports ZaltaLor.Common.Core

Namespace Serialization
<LicenseProvider(GetType(j.gg))> _
Public Class PrimingPointDP
    Public Property RelativePosition As Double
    Public Property PrimeTime As Double
    Public Property NumberOfPrimers As Integer
    Public Property NumberOfDetonators As Integer

    Public Property Primer As PrimerDP
    Public Property Detonator As DetonatorDP

    Shared Sub New()
        LicenseManager.Validate(GetType(PrimingPointDP))
    End Sub

    ''' <summary>
    ''' pp must not be Nothing, because its members are read without a check. A Nothing primer on pp
    ''' becomes a Nothing Primer package.
    ''' </summary>
    Public Shared Function GetDataPackage(ByVal pp As PrimingPoint) As PrimingPointDP
        Dim primingPointDP As New PrimingPointDP()
        With primingPointDP
            .RelativePosition = pp.relativePosition
            .PrimeTime = pp.PrimeTime
            .NumberOfPrimers = pp.NumberOfPrimers
            .NumberOfDetonators = pp.NumberOfDetonators

            .Primer = PrimerDP.GetDataPackage(pp.Primer)
            .Detonator = DetonatorDP.GetDataPackage(pp.Detonator)
        End With

        Return primingPointDP

    End Function

    Public Shared Function LoadFromDataPackage(dataPackage As PrimingPointDP) As PrimingPoint
        If dataPackage Is Nothing Then
            Return Nothing
        End If

        ' The nested packages are restored first, because the factory takes the finished Detonator
        ' and Primer objects.
        Dim detonator = DetonatorDP.LoadFromDataPackage(dataPackage.Detonator)
        Dim primer = PrimerDP.LoadFromDataPackage(dataPackage.Primer)
        Dim pp = PrimingPointFactory.CreateWithDelay(dataPackage.RelativePosition, dataPackage.PrimeTime, Nothing, primer, detonator, dataPackage.NumberOfPrimers, dataPackage.NumberOfDetonators)

        Return pp

    End Function

    ''' <summary>
    ''' Lists only "PrimingPoint", unlike PrimerDP, which also lists its own package name.
    ''' </summary>
    Public Shared Function GetAcceptableTypeNames() As String()
        Return New String() {NameOf(PrimingPoint)}
    End Function

End Class
End Namespace
