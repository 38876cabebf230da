' Converts cylindrical scaled distances between m per √MJ and ft per √kcal, and supplies
' resource-based unit names. Each unit pair has its own multiplier in a 2×2 table. License
' validation runs in the shared constructor before first use.
Imports System.ComponentModel
Namespace Common.Math.Units
<LicenseProvider(GetType(iRingLicenseProvider))> _
Public NotInheritable Class CylindricalScaledDistanceByEnergy

    ''' <summary>
    ''' Built on the first call to getName, then shared.
    ''' </summary>
    Private Shared abbr As Dictionary(Of CylindricalScaledDistanceByEnergy.unit, String)

    Private Sub New()
    End Sub

    Public Enum unit
        mPerSqrtMJ
        ftPerSqrtkcal
    End Enum

    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As CylindricalScaledDistanceByEnergy.unit, ByVal to_unit As CylindricalScaledDistanceByEnergy.unit) As Double
        ' Row is the source unit and column is the target. The diagonal is 1, so converting to the
        ' same unit returns the input. The off-diagonal factors are nearly reciprocal, so a round
        ' trip returns about the starting value. For example, 1 m/√MJ gives 0.212217 ft/√kcal.
        Dim factors(,) As Double = {{1, 0.212217},
                                   {4.71215, 1}}
        Return value * factors(from_unit, to_unit)
    End Function

    ''' <summary>
    ''' Return the full name of the specified unit
    ''' </summary>
    ''' <param name="type">Unit</param>
    ''' <returns>full name</returns>
    ''' <remarks></remarks>
    Public Shared Function getName(ByVal type As CylindricalScaledDistanceByEnergy.unit) As String
        If abbr Is Nothing Then
            abbr = New Dictionary(Of CylindricalScaledDistanceByEnergy.unit, String)
            With abbr
                .Add(CylindricalScaledDistanceByEnergy.unit.mPerSqrtMJ, My.Resources.str_MJ2) 'm / MJ2
                .Add(CylindricalScaledDistanceByEnergy.unit.ftPerSqrtkcal, My.Resources.str_ft_kcal) 'ft / kcal2
            End With
        End If
        ' Throws KeyNotFoundException for an enum value that is not in the dictionary.
        Return abbr(type)
    End Function

    Shared Sub New()
        LicenseManager.Validate(GetType(CylindricalScaledDistanceByEnergy))
    End Sub

End Class
End Namespace
