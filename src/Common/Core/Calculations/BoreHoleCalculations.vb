' Static borehole formulas: specific volumes, a pressure factor, dynamic and intrinsic borehole
' pressures, and charge energy. The outputs chain together: SpecificVolumeExplosiveCalculation
' feeds SpecificVolumeGasCalculation, which feeds Alpha_hCalculation, and the dynamic borehole
' pressure feeds the intrinsic variant. No input is validated, so zero divisors pass straight into
' the arithmetic.
Option Explicit On
Option Strict On
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Common.Math

Namespace Common.Core.Calculations
Public NotInheritable Class BoreHoleCalculations
    Public Shared Function SpecificVolumeExplosiveCalculation(explosive_specific_gravity As Double) As Double
        ' Reciprocal of the specific gravity. Example: 1.25 gives 0.8.
        Return 1 / explosive_specific_gravity
    End Function

    Public Shared Function SpecificVolumeGasCalculation(borehole_diameter As Double, explosive_diameter As Double, specific_volume_explosive As Double) As Double
        Return borehole_diameter / explosive_diameter * specific_volume_explosive
    End Function

    ''' <summary>
    ''' Decays exponentially from 1.1 at a specific gas volume of zero.
    ''' </summary>
    Public Shared Function Alpha_hCalculation(specific_volume_gas As Double) As Double
        Return 1.1 * System.Math.Exp(-0.473 * specific_volume_gas)
    End Function

    Public Shared Function DynamicBoreholePressureCalculation(fracture_index As Double, explosive_diameter As Double, borehole_diameter As Double, r As Double, borehole_column As Double, borehole_depth As Double, explosive_density As Double, explosive_velocity As Double) As Double
        ' The fracture term simplifies to 10000 / fracture_index; for example, an index of 50
        ' gives 200.
        Dim pressure As Double = 0.0162 * (100 / (fracture_index / 100)) * System.Math.Pow(explosive_diameter / borehole_diameter, r) * System.Math.Sqrt(borehole_column / borehole_depth) * explosive_density * (System.Math.Pow(explosive_velocity, 2) / 8)
        ' Divides by 100000 and then by 1000, which scales the result down by 1e8 in total.
        Return pressure / 100000.0 / 1000.0
    End Function

    Public Shared Function DynamicIntrinsicBoreholePressureCalculation(dynamic_borehole_pressure As Double, explosive_density As Double, explosive_velocity As Double, rock_density As Double, pwave_velocity As Double) As Double
        Return dynamic_borehole_pressure * System.Math.Pow(explosive_density * explosive_velocity / (rock_density * pwave_velocity), 1 / 4)
    End Function

    Public Shared Function IntrinsicDetonationPressureCalculation(loaded_density As Double, detonation_velocity As Double) As Double
        Dim dPAMLIN As Double = 3.906
        ' Example: density 1.2 and velocity 5000 give 1000 * 3e7 / 3.906 ≈ 7.68e9, before the
        ' Pascal-to-gigaPascal conversion below.
        Dim dPA As Double = 1000 * (loaded_density * System.Math.Pow(detonation_velocity, 2)) / dPAMLIN
        Return Pressure.Convert(dPA, Pressure.unit.Pascal, Pressure.unit.gigaPascal)
    End Function

    Public Shared Function ExplosiveEnergyInBoreholeCalculation(loaded_density As Double, thermochemical_energy As Double, charge_diameter As Double, charge_length As Double) As Double
        ' The diameter is divided by 10 and the length multiplied by 100 before the cylinder
        ' volume is formed.
        Dim rc_dm As Double = charge_diameter / 10
        Dim lc_m As Double
        Dim Ec_J As Double
        lc_m = charge_length * 100
        Ec_J = loaded_density * thermochemical_energy * System.Math.PI * System.Math.Pow(rc_dm / 2, 2) * lc_m
        Return Ec_J
    End Function
End Class
End Namespace
