Imports System.ComponentModel
Namespace Common.Math.Units
''' <summary>
''' Different methods of quantifying chemical explosives
''' </summary>
''' <remarks></remarks>
<LicenseProvider(GetType(iRingLicenseProvider))> _
Public NotInheritable Class WeightEnergy

    ''' <summary>
    ''' Filled on the first getName call and reused afterwards.
    ''' </summary>
    Private Shared abbr As Dictionary(Of WeightEnergy.unit, String)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The units of measuring quantity of explosives
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum unit
        ''' <summary>
        ''' MJ/kg
        ''' </summary>
        ''' <remarks></remarks>
        mJPerKg

        ''' <summary>
        ''' kcal/lb
        ''' </summary>
        ''' <remarks></remarks>
        kcalPerPound

        ''' <summary>
        ''' cal/g
        ''' </summary>
        ''' <remarks></remarks>
        calPerg

        ''' <summary>
        ''' J/kg
        ''' </summary>
        ''' <remarks></remarks>
        JPerKg

        ''' <summary>
        ''' MJ/tonne
        ''' </summary>
        MJPerTonne

        ''' <summary>
        ''' Enum order is the index into the factor array in Convert, so a new member goes at the
        ''' end with a matching factor.
        ''' </summary>
        kcalPerTon
    End Enum

    ''' <summary>
    ''' Converts through MJ/kg, the unit with factor 1. Each factor is one unit expressed in MJ/kg.
    ''' Example: 1000 cal/g × 0.004184 = 4.184 MJ/kg, and 4.184 ÷ 0.009224141 ≈ 453.6 kcal/lb.
    ''' </summary>
    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As WeightEnergy.unit, ByVal to_unit As WeightEnergy.unit) As Double
        If from_unit = to_unit Then
            Return value
        End If
        Dim factors() As Double = {1, 0.009224141,
                                   0.004184, 1.0E-06, 0.001, 0.0000046120705}
        ' A value outside the enum range throws IndexOutOfRangeException here.
        Dim base_value As Double = value * factors(from_unit)
        Return base_value / factors(to_unit)
    End Function

    ''' <summary>
    ''' Return the full name of the specified unit
    ''' </summary>
    ''' <param name="type">Unit</param>
    ''' <returns>full name</returns>
    ''' <remarks></remarks>
    Public Shared Function getName(ByVal type As WeightEnergy.unit) As String
        If abbr Is Nothing Then
            abbr = New Dictionary(Of WeightEnergy.unit, String)
            With abbr
                .Add(WeightEnergy.unit.mJPerKg, My.Resources.str_MJ_kg) 'MJ/kg
                .Add(WeightEnergy.unit.kcalPerPound, My.Resources.str_kcal_lb) 'kcal/lb
                .Add(WeightEnergy.unit.calPerg, My.Resources.str_cal) 'cal/g
                .Add(WeightEnergy.unit.JPerKg, My.Resources.str_kg) 'J/kg
                .Add(WeightEnergy.unit.MJPerTonne, My.Resources.str_MJ_tonne) 'MJ/tonne
                .Add(WeightEnergy.unit.kcalPerTon, My.Resources.str_kcal_ton) 'kcal/ton
            End With
        End If
        ' Throws KeyNotFoundException for a unit with no entry.
        Return abbr(type)
    End Function

    ''' <summary>
    ''' Runs once before first use. A failed licence check surfaces as TypeInitializationException
    ''' on any later use of the type.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(WeightEnergy))
    End Sub

End Class
End Namespace
