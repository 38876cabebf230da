' Converts a Primer into a PrimerDP package made only of properties, and converts such a package
' back, so that primer data can be serialized and restored. GetDataPackage copies the Primer's
' values into a new package, and LoadFromDataPackage copies them into a new Primer. Both return
' Nothing when given Nothing, so a caller such as PrimingPointDP can pass an absent primer without
' checking first. The static constructor checks the license before either conversion can run.
Imports System.ComponentModel
Imports ZaltaLor.Common.Core

Namespace Serialization
<LicenseProvider(GetType(j.gg))> _
Public Class PrimerDP
    Public Property PrimerId As Integer
    ''' <summary>
    ''' Holds the Primer's ID property, not a separate name field; the two conversions map ID and
    ''' PrimerName onto each other.
    ''' </summary>
    Public Property PrimerName As String
    Public Property PrimerType As String
    Public Property ManufaturerName As String
    Public Property MiningMethod As String
    Public Property DataSource As String
    Public Property Comments As String

    Public Property Diameter As Double
    Public Property Length As Double

    Public Property PrimacordTunnels As Integer
    Public Property Capwells As Integer

    Public Property FumeClass As String

    Public Property DetonatorSensitivity As Double
    Public Property PrimacordSensitivity As Double

    Public Property Density As Double
    Public Property DetonationVelocity As Double
    Public Property DetonationPressure As Double
    Public Property UnitWeight As Double

    ''' <summary>
    ''' Stored as a System.Drawing.Color structure, so it is copied by value in both directions.
    ''' </summary>
    Public Property Color As Drawing.Color

    ''' <summary>
    ''' Runs once, before the type is first used. LicenseManager.Validate throws a LicenseException
    ''' when no valid license is granted for PrimerDP, and after that the type cannot be used.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(PrimerDP))
    End Sub

    ''' <summary>
    ''' Builds a new, independent package from the given primer. Later changes to the primer do not
    ''' reach the package.
    ''' </summary>
    Public Shared Function GetDataPackage(ByVal item As Primer) As PrimerDP
        Dim iPrimer As Primer = item


        ' A missing primer becomes a missing package rather than an empty one, so a round trip
        ' keeps Nothing as Nothing.
        If iPrimer Is Nothing Then
            Return Nothing
        End If


        Dim primerDp As New PrimerDP
        primerDp.PrimerId = iPrimer.PrimerID
        primerDp.PrimerName = iPrimer.ID
        primerDp.PrimerType = iPrimer.PrimerType
        primerDp.ManufaturerName = iPrimer.ManufacturerName
        primerDp.MiningMethod = iPrimer.MiningMethod
        primerDp.DataSource = iPrimer.Datasource
        primerDp.Comments = iPrimer.Comments

        primerDp.Diameter = iPrimer.Diameter
        primerDp.Length = iPrimer.Length

        primerDp.PrimacordTunnels = iPrimer.PrimacordTunnels
        primerDp.PrimacordTunnels = iPrimer.PrimacordTunnels
        primerDp.FumeClass = iPrimer.FumeClass

        primerDp.DetonatorSensitivity = iPrimer.DetonatorSensitivity
        primerDp.PrimacordSensitivity = iPrimer.PrimacordSensitivity

        primerDp.Density = iPrimer.Density
        primerDp.DetonationVelocity = iPrimer.DetonationVelocity
        primerDp.DetonationPressure = iPrimer.DetonationPressure
        primerDp.UnitWeight = iPrimer.UnitWeight

        primerDp.Color = iPrimer.Color
        primerDp.Capwells = iPrimer.Capwells

        Return primerDp
    End Function


    ''' <summary>
    ''' Creates a new Primer instead of updating an existing one, so primers restored from the same
    ''' package are separate objects.
    ''' </summary>
    Public Shared Function LoadFromDataPackage(dp As PrimerDP) As Primer
        If dp Is Nothing Then
            Return Nothing
        End If

        Dim primer As New Primer
        primer.PrimerID = dp.PrimerId
        primer.ID = dp.PrimerName
        primer.PrimerType = dp.PrimerType
        primer.ManufacturerName = dp.ManufaturerName
        primer.MiningMethod = dp.MiningMethod
        primer.Datasource = dp.DataSource
        primer.Comments = dp.Comments

        primer.Diameter = dp.Diameter
        primer.Length = dp.Length

        primer.PrimacordTunnels = dp.PrimacordTunnels
        primer.PrimacordTunnels = dp.PrimacordTunnels
        primer.FumeClass = dp.FumeClass

        primer.DetonatorSensitivity = dp.DetonatorSensitivity
        primer.PrimacordSensitivity = dp.PrimacordSensitivity

        primer.Density = dp.Density
        primer.DetonationVelocity = dp.DetonationVelocity
        primer.DetonationPressure = dp.DetonationPressure
        primer.UnitWeight = dp.UnitWeight

        primer.Color = dp.Color
        primer.Capwells = dp.Capwells

        Return primer
    End Function

    ''' <summary>
    ''' NameOf yields unqualified names, so this returns {"PrimerDP", "Primer"}: both the package
    ''' type and the domain type.
    ''' </summary>
    Public Shared Function GetAcceptableTypeNames() As String()
        Return New String() {NameOf(PrimerDP), NameOf(Primer)}
    End Function

End Class
End Namespace
