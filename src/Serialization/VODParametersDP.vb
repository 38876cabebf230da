' Moves a Core VODParameters object to and from a flat package of named terms, velocities,
' diameters and density. Two names cross over: the package's CriticalVelocity holds the source's
' VelocityParameter, while ActualCriticalVelocity holds the source's CriticalVelocity, and
' LoadFromDataPackage reverses that same mapping. Four values are nullable in the package, and on
' load they are written only when present.
Imports System.ComponentModel
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common
Imports ZaltaLor.Serialization

Namespace Serialization


<LicenseProvider(GetType(j.gg))>
Public Class VODParametersDP

    ''' <summary>
    ''' Validation runs once in the type initializer, and a throw here makes every later use of the
    ''' class fail.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(VODParametersDP))
    End Sub

    Property Name As String
    Property m_Term As Double
    Property n_Term As Double
    Property c_Term As Double
    Property Vi_Slope As Double
    Property Vi_Intercept As Double
    Property CriticalVelocity As Nullable(Of Double)
    Property CriticalDiameter As Nullable(Of Double)
    Property IdealDiameter As Nullable(Of Double)
    Property Density As Nullable(Of Double)
    Property ActualCriticalVelocity As Double
    Property IdealVelocity As Double

    Public Shared Function GetDataPackage(ByVal item As ZaltaLor.Common.Core.VODParameters) As ZaltaLor.Serialization.VODParametersDP
        Dim cp As New ZaltaLor.Serialization.VODParametersDP
        cp.Name = item.Name
        cp.m_Term = item.m_Term
        cp.n_Term = item.n_Term
        cp.c_Term = item.c_Term
        cp.Vi_Slope = item.Vi_Slope
        cp.Vi_Intercept = item.Vi_Intercept
        ' Crossed mapping: VelocityParameter goes into CriticalVelocity, and CriticalVelocity goes
        ' into ActualCriticalVelocity further down.
        cp.CriticalVelocity = item.VelocityParameter
        cp.CriticalDiameter = item.CriticalDiameter
        cp.IdealDiameter = item.IdealDiameter
        cp.Density = item.Density
        cp.ActualCriticalVelocity = item.CriticalVelocity
        cp.IdealVelocity = item.IdealVelocity
        Return cp
    End Function

    Public Shared Function LoadFromDataPackage(ByVal dp As VODParametersDP) As VODParameters
        If dp IsNot Nothing Then
            Dim newParameter As New VODParameters
            newParameter.Name = dp.Name
            newParameter.m_Term = dp.m_Term
            newParameter.n_Term = dp.n_Term
            newParameter.c_Term = dp.c_Term
            newParameter.Vi_Slope = dp.Vi_Slope
            newParameter.Vi_Intercept = dp.Vi_Intercept
            ' A missing value is skipped rather than copied, so the new object keeps whatever its
            ' own constructor set. For example, a package with Density = Nothing leaves
            ' newParameter.Density at that initial value.
            If dp.CriticalVelocity.HasValue Then
                newParameter.VelocityParameter = dp.CriticalVelocity.Value
            End If
            If dp.CriticalDiameter.HasValue Then
                newParameter.CriticalDiameter = dp.CriticalDiameter.Value
            End If
            If dp.IdealDiameter.HasValue Then
                newParameter.IdealDiameter = dp.IdealDiameter.Value
            End If
            If dp.Density.HasValue Then
                newParameter.Density = dp.Density.Value
            End If
            newParameter.CriticalVelocity = dp.ActualCriticalVelocity
            newParameter.IdealVelocity = dp.IdealVelocity
            Return newParameter
        End If

        ' Reached only when dp is Nothing.
        Return Nothing
    End Function

    Public Shared Function GetAcceptableTypeNames() As String()
        Return New String() {"ZaltaLor.Common.Core.VODParameters",
                             "VODParameters"}
    End Function

End Class

End Namespace
