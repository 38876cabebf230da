' Static explosive-strength and detonation-velocity formulas. Strength is measured relative to
' fixed reference constants for density and energy, and the ThermoChemicalEnergyCalculation
' overloads invert the two relative-strength methods. CalculateVOD splits the diameter range at
' the critical and ideal diameters and calls VODFunc only in between, while CalculateVODUnclamped
' calls it for every diameter at or above critical.
Option Explicit On
Option Strict On
Imports ZaltaLor.Common.Math.NumericalMethods.FittableFunctions
Imports ZaltaLor.Common.Math.NumericalMethods
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Extensions

Namespace Common.Core.Calculations
Public NotInheritable Class ExplosiveCalculations
    Const AMMONITE_BULK_DENSITY As Double = 0.85
    Const AMMONITE_ENERGY As Double = 880.0

    ''' <summary>
    ''' The private constructor stops instantiation; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example: an energy of 1100 gives an RWS of 1.25.
    ''' </summary>
    Public Shared Function RelativeWeightStrengthCalculation(thermochemical_energy As Double) As Double
        Return thermochemical_energy / AMMONITE_ENERGY
    End Function

    ''' <summary>
    ''' Continuing that example, density 1.02 gives 1.25 * 1.02 / 0.85 = 1.5.
    ''' </summary>
    Public Shared Function RelativeBulkStrengthCalculation(thermochemical_energy As Double, density As Double) As Double
        Return RelativeWeightStrengthCalculation(thermochemical_energy) * density / AMMONITE_BULK_DENSITY
    End Function

    Public Shared Function ThermoChemicalEnergyCalculation(RWS As Double) As Double
        Return RWS * AMMONITE_ENERGY
    End Function

    Public Shared Function ThermoChemicalEnergyCalculation(RBS As Double, density As Double) As Double
        ' Inverts RelativeBulkStrengthCalculation: 1.5 * 880 * 0.85 / 1.02 gives back 1100.
        Return RBS * AMMONITE_ENERGY * AMMONITE_BULK_DENSITY / density
    End Function

    Public Shared Function CalculateVOD(diameter As Double, critical_diameter As Double, critical_velocity As Double, ideal_diameter As Double, ideal_velocity As Double, density As Double, m As Double, n As Double, c As Double, vi_slope As Double, vi_intercept As Double, velocity_param As Double) As Double
        Dim vod As Double
        ' The checks run in order: below critical gives 0, exactly critical gives
        ' critical_velocity, and at or above ideal gives ideal_velocity. Only diameters strictly
        ' between the two reach VODFunc.
        Dim lessThanCritical As Boolean = diameter < critical_diameter
        If lessThanCritical Then
            vod = 0
        Else
            If diameter = critical_diameter Then
                vod = critical_velocity
            Else
                If diameter >= ideal_diameter Then
                    vod = ideal_velocity
                Else
                    ' VODFunc takes its parameters positionally in the order shown, so the order
                    ' of this array must not change. The result is passed through Clamp with the
                    ' critical and ideal velocities as bounds.
                    vod = VODFunc(diameter, {m, n, c, vi_slope, vi_intercept, velocity_param, critical_diameter, density}).Clamp(
                    critical_velocity, ideal_velocity)
                End If
            End If
        End If

        ' Every branch is rounded to one decimal place.
        Return System.Math.Round(vod, 1)
    End Function

    Public Shared Function CalculateVODUnclamped(diameter As Double, critical_diameter As Double, density As Double, m As Double,
                                          n As Double, c As Double, vi_slope As Double, vi_intercept As Double,
                                          velocity_param As Double) As Double
        Dim vod As Double
        If diameter < critical_diameter Then
            vod = 0
        Else
            ' There is no ideal-diameter cap and no clamp here, so VODFunc's raw value is used for
            ' every diameter at or above critical.
            vod = VODFunc(diameter, {m, n, c, vi_slope, vi_intercept, velocity_param, critical_diameter, density})
        End If

        Return System.Math.Round(vod, 1)
    End Function

    Public Shared Function CalculateIdealVOD(vi_slope As Double, vi_intercept As Double, density As Double) As Double
        ' Linear in density about 1, so density 1 returns the intercept. Example: slope 2000,
        ' intercept 5000, density 1.2 gives 5400. A NaN result is replaced by 0.
        Dim vod As Double = vi_intercept + vi_slope * (density - 1)
        If Double.IsNaN(vod) Then
            vod = 0
        End If

        Return vod
    End Function
End Class
End Namespace
