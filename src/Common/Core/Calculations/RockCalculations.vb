' Rock-mechanics formulas exposed as shared functions on a class that cannot be instantiated; each
' takes Doubles, returns a Double and keeps no state between calls. The functions form chains.
' Velocities and density give Poisson's ratio and the moduli. The moduli give the compressibility
' and stiffness factors and the fracture index. Those values then feed the static, dynamic and
' in-situ strengths, the decay and break-rate factors, and the crack velocity. Moduli move between
' GigaPascals and Pascals through Pressure.Convert. The worked numbers in the comments below
' follow one set of inputs through the whole chain.
Imports System.ComponentModel
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Units

Namespace Common.Core.Calculations
    ''' <summary>
    ''' EWIRING-3808 - Class contains Metric Based form calculations
    ''' </summary>
    <Global.System.ComponentModel.LicenseProviderAttribute(GetType(j.gg))>
    Public NotInheritable Class RockCalculations

        ''' <summary>
        ''' Runs once, before the first use of any shared function. If LicenseManager.Validate
        ''' refuses the license, it throws and the type fails to initialise, so every later call
        ''' into the class fails as well.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(RockCalculations))
        End Sub

        ''' <summary>
        ''' The private constructor stops anyone creating an instance, so the functions can only be
        ''' called through the class name.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Methods"

#Region "Nested Matematical Model Calculations"

#Region " Bulk Modulus"

        ''' <summary>
        ''' Calculates the Bulk Modulus of a rock
        ''' </summary>
        ''' <param name="youngs_modulus">Young's Modulus [GigaPascals]</param>
        ''' <param name="poissons_ratio">Poisson's Ratio [Dimensionless]</param>
        ''' <returns>Bulk Modulus [GigaPascals]</returns>
        Public Shared Function BulkModulusCalculation(youngs_modulus As Double, poissons_ratio As Double) As Double
            ' A zero Young's modulus is allowed and only negative values are rejected. Poisson's
            ' ratio must lie in [-1, 0.5]. At exactly 0.5 the divisor below becomes 3*(1-1)=0, so
            ' a positive modulus returns +Infinity and a zero modulus returns NaN.
            If youngs_modulus < 0 Then
                Throw New ArgumentOutOfRangeException("youngs_modulus")
            ElseIf poissons_ratio < -1 OrElse poissons_ratio > 0.5 Then
                Throw New ArgumentOutOfRangeException("poissons_ratio")
            End If

            ' K = E / (3(1-2v)). Example: E=30, v=0.25 gives 30/(3*0.5) = 20. The factor 3(1-2v)
            ' is the value that CompressibilityFactorCalculation returns as E/K.
            Dim tmp_bulk_modulus = youngs_modulus / (3 * (1 - 2 * poissons_ratio))
            Return tmp_bulk_modulus
        End Function

        ''' <summary>
        ''' Calculates the Bulk Modulus of a rock when velocities and rock-density are known
        ''' </summary>
        ''' <param name="rock_density">Rock Density [Grams per cubic centimetre]</param>
        ''' <param name="pwave_velocity">P-Wave Velocity [Metres per second]</param>
        ''' <param name="swave_velocity">S-Wave Velocity [Metres per second]</param>
        ''' <returns>Bulk Modulus [GigaPascal]</returns>
        Public Shared Function BulkModulusCalculation(rock_density As Double, pwave_velocity As Double, swave_velocity As Double) As Double

            ' Modulus[Pa]
            Dim value = rock_density * (System.Math.Pow(pwave_velocity, 2) - (4.0 / 3.0 * System.Math.Pow(swave_velocity, 2)))

            ' Pa to GPa
            Return Pressure.Convert(value, Pressure.unit.Pascal, Pressure.unit.gigaPascal)

        End Function

#End Region

#Region "Shear Modulus"

        ''' <summary>
        ''' Calculates the Shear Modulus of a rock
        ''' </summary>
        ''' <param name="youngs_modulus">Young's Modulus [GigaPascals]</param>
        ''' <param name="poissons_ratio">Poisson's Ratio [Dimensionless]</param>
        ''' <returns>Shear Modulus [GigaPascals]</returns>
        Public Shared Function ShearModulusCalculation(youngs_modulus As Double, poissons_ratio As Double) As Double
            ' Same range rules as the bulk modulus check. At v=-1 the divisor below becomes
            ' 2*(1-1)=0, so a positive modulus returns +Infinity.
            If youngs_modulus < 0 Then
                Throw New ArgumentOutOfRangeException("youngs_modulus")
            ElseIf poissons_ratio < -1 OrElse poissons_ratio > 0.5 Then
                Throw New ArgumentOutOfRangeException("poissons_ratio")
            End If

            ' G = E / (2(1+v)). Example: E=30, v=0.25 gives 30/2.5 = 12.
            ' YoungsModulusCalculation(shear, ratio) inverts this formula exactly.
            Dim shear_modulus = youngs_modulus / (2 * (1 + poissons_ratio))
            Return shear_modulus
        End Function

        ''' <summary>
        ''' Calculates the Shear Modulus of a rock
        ''' </summary>
        ''' <param name="density">Density [Gramme per Centimeter]</param>
        ''' <param name="swave_velocity">S-Wave Velocity [Metres Per Second]</param>
        ''' <returns>Shear Modulus [GigaPascals]</returns>
        Public Shared Function ShearModulusCalculationVelocity(density As Double, swave_velocity As Double) As Double

            ' Mod[Pa]
            Dim value = density * System.Math.Pow(swave_velocity, 2)

            ' Pa to GPa
            Return Pressure.Convert(value, Pressure.unit.Pascal, Pressure.unit.gigaPascal)

        End Function

#End Region

#Region "PWaveVelocity"

        ''' <summary>
        ''' Both moduli arrive in GigaPascals and are converted to Pascals before Vp = sqrt((K + 4/3
        ''' G) / density). Example: K=20, G=12, density=2500 gives sqrt(36e9/2500) ≈ 3794.7. There
        ''' is no argument check: a zero density yields Infinity, and a negative numerator yields
        ''' NaN from Sqrt.
        ''' </summary>
        Public Shared Function PWaveVelocityCalculation(density As Double, bulk_modulus As Double, shear_modulus As Double) As Double

            ' Pa
            Dim valueBulkModulus = Pressure.Convert(bulk_modulus, Pressure.unit.gigaPascal, Pressure.unit.Pascal)

            ' Pa
            Dim valueShearModulus = Pressure.Convert(shear_modulus, Pressure.unit.gigaPascal, Pressure.unit.Pascal)

            ' values in Pa so it can be securely calculated
            Return System.Math.Sqrt((valueBulkModulus + (4.0 / 3.0 * valueShearModulus)) / density)

        End Function

#End Region

#Region "SWaveVelocity"

        ''' <summary>
        ''' Vs = sqrt(G / density), with G converted from GigaPascals to Pascals first. Example:
        ''' G=12, density=2500 gives sqrt(4.8e6) ≈ 2190.9. A zero density gives Infinity and a
        ''' negative modulus gives NaN.
        ''' </summary>
        Public Shared Function SWaveVelocityCalculation(density As Double, shear_modulus As Double) As Double

            ' Pa
            Dim valueShearModulus = Pressure.Convert(shear_modulus, Pressure.unit.gigaPascal, Pressure.unit.Pascal)

            ' Value = Pa
            Return System.Math.Sqrt(valueShearModulus / density)

        End Function

#End Region

#Region "Fracture Index"

        ''' <summary>
        ''' Calculates the Fracture Index of a rock
        ''' </summary>
        ''' <param name="youngs_modulus">Young's Modulus [GigaPascals]</param>
        ''' <param name="bulk_modulus">Bulk Modulus [GigaPascals]</param>
        ''' <param name="poissons_ratio">Poisson's Ratio [Dimensionless]</param>
        ''' <returns>The Fracture Index [Dimensionless]</returns>
        Public Shared Function FractureIndexCalculation(youngs_modulus As Double, bulk_modulus As Double,
                                                        poissons_ratio As Double) As Double
            ' FI = (1 - e^(-1/(3(1-2v)))) * e^(-E/K). The inner 1/(3(1-2v)) is K/E as
            ' BulkModulusCalculation derives it, but here v, E and K are taken separately and not
            ' checked. Example: v=0.25 gives 1-e^-0.6667 ≈ 0.4866; E=30, K=20 gives e^-1.5 ≈
            ' 0.2231; the product is ≈ 0.1086. A zero bulk modulus with positive E makes the
            ' second factor 0.
            Dim fracture_index = (1 - System.Math.Pow(System.Math.E, -(1 / (3 * (1 - (2 * poissons_ratio)))))) *
                                 System.Math.Pow(System.Math.E, -(youngs_modulus / bulk_modulus))
            Return fracture_index
        End Function

#End Region

#Region "Static Compressive Strength"

        ''' <summary>
        ''' Calculates the Static Compressive Strength of rock
        ''' </summary>
        ''' <param name="static_tensile_strength">Static Tensile Strength [Megapascals]</param>
        ''' <param name="poissons_ratio">Poisson's Ratio [Dimensionless]</param>
        ''' <param name="stiffness_factor">Stiffness Factor [Dimensionless]</param>
        ''' <returns>Static Compressive Strength [Megapascals]</returns>
        ''' <remarks>LIF-1585, page 3</remarks>
        Public Shared Function StaticCompressiveStrengthCalculation(static_tensile_strength As Double,
                                                                    poissons_ratio As Double,
                                                                    stiffness_factor As Double) As Double
            ' In Visual Basic, ^ binds tighter than *, so this evaluates T * e^v * e^s, which is T
            ' * e^(v+s). Example: T=10, v=0.25 and stiffness 2.5 (the E/G ratio from
            ' StiffnessFactorCalculation for E=30, G=12) give 10*e^2.75 ≈ 156.4.
            Dim static_compressive_strength = static_tensile_strength * System.Math.E ^ poissons_ratio *
                                              System.Math.E ^ stiffness_factor
            Return static_compressive_strength
        End Function

#End Region
#Region "Dynamic Compressive Strength"

        ''' <summary>
        ''' Calculates the DCS according to a fixed factor
        ''' </summary>
        ''' <param name="static_compressive_strength">Static Compressive Strength [Megapascals]</param>
        ''' <returns>Dynamic Compressive Strength [Megapascals]</returns>
        Public Shared Function DynamicCompressiveStrengthCalculation(static_compressive_strength As Double) As Double
            ' Fixed 25% uplift over the static value. Example: 156.4 becomes 195.5.
            Dim dynamic_compressive_strength = 1.25 * static_compressive_strength
            Return dynamic_compressive_strength
        End Function

        ''' <summary>
        ''' The result equals S * (1 + e^(FI/100)). For a non-negative fracture index the
        ''' exponential is at least 1, so the result is at least twice the static value. Example:
        ''' S=156.4, FI=0.1086 gives 156.4 * 2.00109 ≈ 313.0.
        ''' </summary>
        Public Shared Function DynamicCompressiveStrengthCalculation(static_compressive_strength As Double,
                                                                     fracture_index As Double) As Double
            Dim dynamic_compressive_strength = static_compressive_strength +
                                               System.Math.Exp(fracture_index / 100) * static_compressive_strength
            Return dynamic_compressive_strength
        End Function

        ''' <summary>
        ''' Calculates the Dynamic Compressive Strength of a rock
        ''' </summary>
        ''' <param name="static_compressive_strength">Static Compressive Strength [Megapascals]</param>
        ''' <param name="poisson_ratio">Poissons's Ratio [Dimensionless]</param>
        ''' <param name="fracture_index">Fracture Index [Dimensionless]</param>
        ''' <returns>Dynamic Compressive Strength [Megapascals]</returns>
        ''' <remarks>LIF-1585, page 3</remarks>
        Public Shared Function DynamicCompressiveStrengthCalculation(static_compressive_strength As Double,
                                                                     poisson_ratio As Double, fracture_index As Double,
                                                                     decay_factor_poisson As Double) As Double
            ' S * e^v * e^FI / decay. When decay comes from PoissonratioDecayFactorCalculation
            ' with the same ratio it equals e^(-2v), so the whole expression reduces to S *
            ' e^(3v+FI). Example: S=156.4, v=0.25, FI=0.1086 and decay 0.6065 give 156.4 *
            ' e^0.8586 ≈ 369.1. A zero decay factor gives Infinity, or NaN if S is also 0.
            Dim dynamic_compressive_strength = static_compressive_strength * System.Math.Exp(poisson_ratio) * System.Math.Exp(fracture_index) / decay_factor_poisson
            Return dynamic_compressive_strength
        End Function

#End Region
#Region "Dynamic Tensile Strength"

        ''' <summary>
        ''' Calculates the DTS according to a fixed factor
        ''' </summary>
        ''' <param name="static_tensile_strength">Static Tensile Strength [Megapascals]</param>
        ''' <returns>Dynamic Tensile Strength [Megapascals]</returns>
        Public Shared Function DynamicTensileStrengthCalculation(static_tensile_strength As Double) As Double
            ' Same fixed 25% uplift as the compressive overload. Example: 10 becomes 12.5.
            Dim dynamic_tensile_strength = 1.25 * static_tensile_strength
            Return dynamic_tensile_strength
        End Function

        ''' <summary>
        ''' Same shape as the two-argument compressive overload: T * (1 + e^(FI/100)). Example:
        ''' T=10, FI=0.1086 gives ≈ 20.01.
        ''' </summary>
        Public Shared Function DynamicTensileStrengthCalculation(static_tensile_strength As Double,
                                                                 fracture_index As Double) As Double
            Dim dynamic_tensile_strength = static_tensile_strength + System.Math.Exp(fracture_index / 100) *
                                           static_tensile_strength
            Return dynamic_tensile_strength
        End Function

        ''' <summary>
        ''' Calculates the Dynamic Tensile Strength of a rock
        ''' </summary>
        ''' <param name="static_tensile_strength">Static Tensile Strength [Megapascals]</param>
        ''' <param name="poisson_ratio">Poissons's Ratio [Dimensionless]</param>
        ''' <param name="fracture_index">Fracture Index [Dimensionless]</param>
        ''' <returns>Dynamic Tensile Strength [Megapascals]</returns>
        ''' <remarks>LIF-1585, page 3</remarks>
        Public Shared Function DynamicTensileStrengthCalculation(static_tensile_strength As Double,
                                                                 poisson_ratio As Double, fracture_index As Double,
                                                                 decay_factor_poisson As Double) As Double
            Dim dynamic_tensile_strength As Double
            ' Same formula as the four-argument compressive overload, applied to tensile strength.
            ' Example: T=10, v=0.25, FI=0.1086, decay 0.6065 gives 10 * e^0.8586 ≈ 23.6.
            dynamic_tensile_strength = static_tensile_strength * System.Math.Exp(poisson_ratio) * System.Math.Exp(fracture_index) / decay_factor_poisson
            Return dynamic_tensile_strength
        End Function

#End Region
#Region "In Situ Compressive Strength"

        Public Shared Function InsituCompressiveStrengthCalculation(static_compressive_strength As Double,
                                                                    poissons_ratio As Double, jrc As Double, rmr As Double,
                                                                    rqd As Double, compressibility As Double,
                                                                    stiffness As Double, fractureIndex As Double) As Double
            ' The result is S times four factors. The first is e^(1-FI)/e^(1+v) = e^-(FI+v), the
            ' value DecayFactorCalculation returns. The second is a root-sum-square of jrc/20,
            ' rmr/100 and rqd/100, so each term is 1 at those values and the factor is sqrt(3)
            ' when all three reach them. The third is the natural log of
            ' compressibility+stiffness, which is zero or negative when the sum is at most 1 and
            ' -Infinity or NaN when it is at most 0. Example: S=156.4, FI=0.1086, v=0.25, jrc=10,
            ' rmr=60, rqd=75, sum 1.5+2.5 gives 156.4*0.6987*1.0828*1.3863 ≈ 164.0.
            Dim insitu_compressive_strength As Double = static_compressive_strength * (System.Math.E ^ (1 - fractureIndex) / System.Math.E ^ (
                                                  1 + poissons_ratio)) *
                                                   System.Math.Sqrt(
                                                       System.Math.Pow(jrc / 20, 2) + System.Math.Pow(rmr / 100, 2) +
                                                       System.Math.Pow(rqd / 100, 2)) *
                                                   (System.Math.Log(compressibility + stiffness, System.Math.E))
            Return insitu_compressive_strength
        End Function

#End Region
#Region "In Situ Tensile Strength"

        ''' <summary>
        ''' Linear reduction by (1-v). Example: T=10, v=0.25 gives 7.5. The result turns negative
        ''' for a ratio above 1, because nothing checks the range here.
        ''' </summary>
        Public Shared Function InsituTensileStrengthCalculation(static_tensile_strength As Double,
                                                                poissons_ratio As Double) As Double
            Dim insitu_tensile_strength As Double = static_tensile_strength * (1 - poissons_ratio)
            Return insitu_tensile_strength
        End Function

        Public Shared Function InsituTensileStrengthCalculation(static_tensile_strength As Double,
                                                                poissons_ratio As Double,
                                                                jrc As Double,
                                                                rmr As Double,
                                                                rqd As Double,
                                                                compressibility As Double,
                                                                stiffness As Double,
                                                                fractureIndex As Double) As Double
            ' Uses exactly the same expression as InsituCompressiveStrengthCalculation, with
            ' tensile strength as the scale. With the same example factors (product ≈ 1.0488),
            ' T=10 gives ≈ 10.49.
            Dim insitu_tensile_strength As Double = static_tensile_strength * (System.Math.E ^ (1 - fractureIndex) / System.Math.E ^ (
                                                1 + poissons_ratio)) *
                                                   System.Math.Sqrt(
                                                       System.Math.Pow(jrc / 20, 2) + System.Math.Pow(rmr / 100, 2) +
                                                       System.Math.Pow(rqd / 100, 2)) *
                                                   (System.Math.Log(compressibility + stiffness, System.Math.E))
            Return insitu_tensile_strength
        End Function

#End Region
#Region "Crack Velocity"

        ''' <summary>
        ''' Calculates the crack velocity in a rock
        ''' </summary>
        ''' <param name="swave_velocity">S-Wave Velocity [Metres per second]</param>
        ''' <param name="fracture_index">Fracture Index [Dimensionless]</param>
        ''' <param name="poissons_ratio">Poisson's Ratio [Dimensionless]</param>
        ''' <param name="dynamic_tensile_strength">Dynamic Tensile Strength [Megapascals]</param>
        ''' <param name="dynamic_compressive_strength">Dynamic Compressive Strength [Megapascals]</param>
        ''' <returns>Crack Velocity [Metres per second]</returns>
        ''' <remarks>LIF-1585, page 3</remarks>
        Public Shared Function CrackVelocityCalculation(swave_velocity As Double,
                                                        fracture_index As Double,
                                                        poissons_ratio As Double,
                                                        dynamic_tensile_strength As Double,
                                                        dynamic_compressive_strength As Double) As Double
            ' Vs * e^-FI * e^(1-v) * (DTS/DCS). Example: Vs=2190.9, FI=0.1086, v=0.25 give 2190.9
            ' * e^0.6414 ≈ 4161. With the 1.25-factor strengths, the ratio is 12.5/195.5 ≈ 0.0639,
            ' giving ≈ 266. A zero compressive strength gives Infinity or NaN.
            Dim crack_velocity = swave_velocity * (1 / System.Math.E ^ fracture_index) * System.Math.E ^ (1 - poissons_ratio) *
                                 (dynamic_tensile_strength / dynamic_compressive_strength)
            Return crack_velocity
        End Function

        ''' <summary>
        ''' The three CrackVelocityCalculationOld overloads are told apart by parameter count: 7, 5
        ''' and 4. This overload divides by both the stiffness factor and the fracture index, so
        ''' either being 0 gives Infinity. It also scales by break_rate, as produced by
        ''' BreakRateCalculation.
        ''' </summary>
        Public Shared Function CrackVelocityCalculationOld(swave_velocity As Double,
                                                        fracture_index As Double,
                                                        poissons_ratio As Double,
                                                        static_tensile_strength As Double,
                                                        static_compressive_strength As Double,
                                                        stiffness_factor As Double,
                                                        break_rate As Double) As Double
            Dim crack_velocity = (swave_velocity / stiffness_factor) *
                                 (1 / fracture_index) *
                                 (static_tensile_strength / static_compressive_strength) *
                                 System.Math.Exp(1 - poissons_ratio) *
                                 break_rate
            Return crack_velocity
        End Function

        Public Shared Function CrackVelocityCalculationOld(ShearWaveVelocity As Double,
                                                  FractureIndex As Double,
                                                  DynamicPoissonsRatio As Double,
                                                  StaticTensileStrength As Double,
                                                  StaticCompressiveStrength As Double) As Double

            ' Because ^ is evaluated before / and *, this reads (Vs/FI) * (T/S) * e^(1-v), with /
            ' and * applied left to right. A small fracture index inflates the result. Example:
            ' Vs=2190.9, FI=0.1086, T/S=10/156.4, v=0.25 give ≈ 2731, versus ≈ 266 from
            ' CrackVelocityCalculation.
            Return ShearWaveVelocity / FractureIndex * (StaticTensileStrength / StaticCompressiveStrength) * System.Math.E ^
              (1 - DynamicPoissonsRatio)

        End Function

        Public Shared Function CrackVelocityCalculationOld(swave_velocity As Double, fracture_index As Double, shear_modulus As Double, youngs_modulus As Double) As Double
            ' Vs * e^(FI/100) * (G/E). If G and E come from each other through the shear and
            ' Young's formulas, G/E is 1/(2(1+v)). Example: Vs=2190.9, FI=0.1086, G/E=12/30 give ≈
            ' 877.3.
            Dim crack_velocity = swave_velocity * System.Math.Exp(fracture_index / 100) * (shear_modulus / youngs_modulus)
            Return crack_velocity
        End Function

#End Region
#Region "Poisson's Ratio"

        ''' <summary>
        ''' Calculates the Poisson's Ratio of a rock
        ''' </summary>
        ''' <param name="pwave_velocity">P-Wave Velocity [Metres per second]</param>
        ''' <param name="swave_velocity">S-Wave Velocity [Metres per second]</param>
        ''' <returns>Poisson's Ratio [Dimensionless]</returns>
        ''' <remarks>LIF-1585, page 3</remarks>
        Public Shared Function PoissonsRatioCalculation(pwave_velocity As Double, swave_velocity As Double) As Double
            ' v = (Vp² - 2Vs²) / (2(Vp² - Vs²)). Example: Vp=3794.7, Vs=2190.9 give 4.8e6/1.92e7 =
            ' 0.25, which recovers the ratio used to build those velocities. Equal velocities make
            ' the divisor 0 and return -Infinity. The result is not range-checked, although
            ' BulkModulusCalculation and ShearModulusCalculation throw for ratios outside [-1,
            ' 0.5].
            Dim poissons_ratio =
                    (System.Math.Pow(pwave_velocity, 2) - (2 * System.Math.Pow(swave_velocity, 2))) /
                    (2 * (System.Math.Pow(pwave_velocity, 2) - System.Math.Pow(swave_velocity, 2)))
            Return poissons_ratio
        End Function

#End Region
#Region "Young's Modulus"

        ''' <summary>
        ''' Calculates the Young's Modulus of a rock
        ''' </summary>
        ''' <param name="shear_modulus">Shear Modulus [GigaPascals]</param>
        ''' <param name="poissons_ratio">Poisson's Ratio [Dimensionless]</param>
        ''' <returns>Young's Modulus [GigaPascals]</returns>
        Public Shared Function YoungsModulusCalculation(shear_modulus As Double, poissons_ratio As Double) As Double
            ' E = 2G(1+v), the inverse of ShearModulusCalculation. Example: G=12, v=0.25 gives 30.
            ' No range check is applied here.
            Dim youngs_modulus = 2 * shear_modulus * (1 + poissons_ratio)
            Return youngs_modulus
        End Function

        ''' <summary>
        ''' Calculates the Young's Modulus of a rock
        ''' </summary>
        ''' <param name="rock_density">Rock Density [Grams per cubic centimetre]</param>
        ''' <param name="pwave_velocity">P-Wave Velocity [Metres per second]</param>
        ''' <param name="swave_velocity">S-Wave Velocity [Metres per second]</param>
        ''' <returns>Young's Modulus [GigaPascals]</returns>
        Public Shared Function YoungsModulusCalculation(rock_density As Double,
                                                        pwave_velocity As Double,
                                                        swave_velocity As Double) As Double
            ' mod[Pa]
            Dim value As Double
            ' E = density * Vs² * (3Vp² - 4Vs²) / (Vp² - Vs²), computed before the
            ' Pascal-to-GigaPascal conversion. Example: density 2500, Vp=3794.7, Vs=2190.9 give
            ' 1.2e10 * 2.5 = 3e10 Pa, which becomes 30. Equal velocities divide by zero.
            value = rock_density * System.Math.Pow(swave_velocity, 2) *
                    ((3 * System.Math.Pow(pwave_velocity, 2) - (4 * System.Math.Pow(swave_velocity, 2))) /
                     (System.Math.Pow(pwave_velocity, 2) - System.Math.Pow(swave_velocity, 2)))

            ' Pa to GPa
            Return Pressure.Convert(value, Pressure.unit.Pascal, Pressure.unit.gigaPascal)

        End Function

#End Region
#Region "Compressibility Factor"

        ''' <summary>
        ''' E/K. If K came from BulkModulusCalculation this equals 3(1-2v). Example: 30/20 = 1.5. A
        ''' zero bulk modulus gives Infinity or NaN.
        ''' </summary>
        Public Shared Function CompressibilityFactorCalculation(youngs_modulus As Double,
                                                                bulk_modulus As Double) As Double
            Dim compressibility_factor = youngs_modulus / bulk_modulus
            Return compressibility_factor
        End Function

#End Region
#Region "Stiffness Factor"

        ''' <summary>
        ''' E/G. If G came from ShearModulusCalculation this equals 2(1+v). Example: 30/12 = 2.5.
        ''' This is the stiffness_factor consumed by StaticCompressiveStrengthCalculation and the
        ''' in-situ formulas.
        ''' </summary>
        Public Shared Function StiffnessFactorCalculation(youngs_modulus As Double, shear_modulus As Double) As Double
            Dim stiffness_factor = youngs_modulus / shear_modulus
            Return stiffness_factor
        End Function

#End Region

#Region "Poisson ratio decay factor"

        Public Shared Function PoissonratioDecayFactorCalculation(poisson_ratio As Double) As Double
            ' e^(1-v)/e^(1+v) simplifies to e^(-2v): 1 at v=0 and e^-0.5 ≈ 0.6065 at v=0.25. It
            ' serves as the decay divisor in the four-argument dynamic strength overloads.
            Dim decay_poisson_ratio = System.Math.E ^ (1 - poisson_ratio) / System.Math.E ^ (1 + poisson_ratio)
            Return decay_poisson_ratio
        End Function

#End Region

#Region "Decay Factor"

        Public Shared Function DecayFactorFractureIndex(fracture_index As Double) As Double

            ' Same construction applied to the fracture index, giving e^(-2FI). Example: FI=0.1086
            ' gives ≈ 0.8048.
            Dim decay_factore_fracture_index = System.Math.E ^ (1 - fracture_index) / System.Math.E ^ (1 + fracture_index)
            Return decay_factore_fracture_index
        End Function

        Public Shared Function DecayFactorComponent(decay_factore_fracture_index As Double,
                                                    decay_factor_poisson_ratio_index As Double) As Double
            Dim decay_factor_component As Double
            ' The product of the two decay factors is e^(-2(FI+v)) when they come from the two
            ' functions above. Example: 0.8048 * 0.6065 ≈ 0.4881.
            decay_factor_component = decay_factore_fracture_index * decay_factor_poisson_ratio_index
            Return decay_factor_component
        End Function


        Public Shared Function BreakRateCalculation(fracture_index As Double,
                                                    poisson_ratio As Double,
                                                    mach_ratio As Double) As Double

            Dim break_rate As Double
            ' e^(1-FI)/e^(1+v) = e^-(FI+v), scaled by mach_ratio; / and * apply left to right.
            ' Example: FI=0.1086, v=0.25, mach 1.2 gives 0.6987*1.2 ≈ 0.8385. The result is what
            ' the seven-argument CrackVelocityCalculationOld takes as break_rate.
            break_rate = System.Math.Exp(1 - fracture_index) / System.Math.Exp(1 + poisson_ratio) * mach_ratio
            Return break_rate
        End Function


        Public Shared Function DecayFactorCalculation(fracture_index As Double,
                                                      poisson_ratio As Double) As Double

            Dim decay_factor As Double
            ' The same e^-(FI+v) factor as BreakRateCalculation without the mach scaling. It also
            ' appears inline in both in-situ strength formulas. Example: FI=0.1086, v=0.25 gives ≈
            ' 0.6987.
            decay_factor = System.Math.Exp(1 - fracture_index) / System.Math.Exp(1 + poisson_ratio)
            Return decay_factor
        End Function

#End Region

#End Region

#End Region

    End Class

End Namespace
