' Computes breakage zones around a blasted borehole and derived quantities: crush, shatter,
' minimum, pattern and maximum break radii, pattern spacing and burden, tonnage, and powder and
' energy factors. Most functions first convert caller units (millimetres, gigapascals, grams per
' cubic centimetre) to metres, megapascals and kilograms per cubic metre. From shatter onward,
' each Calculate...Radius function adds an increment to the previous zone's radius, passed as its
' first argument, so callers run crush, shatter, minimum, pattern, then maximum break. Functions
' that validate return Double.NaN for rejected input instead of throwing, and NaN propagates
' through later arithmetic.
Imports ZaltaLor.Common.Math.Units

Namespace Common.Core.Calculations
''' <summary>
''' Holds only Shared functions and declares no fields, so nothing is carried from one call to the
''' next and no instance or setup is needed.
''' </summary>
Public NotInheritable Class BreakCalculations

    ''' <summary>
    ''' Calculating minimum break radius
    ''' </summary>
    Public Shared Function MinimumBreakRadiusCalculation(ByVal borehole_radius As Double,
                                                         ByVal intrinsic_detonation_pressure As Double,
                                                         ByVal dynamic_compressive_strength As Double,
                                                         ByVal poissons_ratio As Double) As Double

        Dim br_radius As Double 'In meters
        Dim i_det_pressure As Double 'In mPa

        ' The radius arrives in millimetres and the result is in metres, so 100 mm becomes 0.1 m
        ' here.
        br_radius = Length.Convert(borehole_radius, Length.Unit.Millimeters, Length.Unit.Meters)
        ' Pressure arrives in gigapascals; after conversion it is in megapascals and
        ' dynamic_compressive_strength must be given in megapascals too, or the ratio below is off
        ' by a factor of a thousand.
        i_det_pressure = Pressure.Convert(intrinsic_detonation_pressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal)

        ' Result is r·√((P+σ)/σ)·e^(−ν); σ is a divisor and must be nonzero. Example: r 0.1 m, P
        ' 10 GPa (10000 MPa), σ 100 MPa, ν 0.25 gives 0.1 × √101 × 0.7788 ≈ 0.783 m.
        Return br_radius * System.Math.Sqrt((i_det_pressure + dynamic_compressive_strength) / dynamic_compressive_strength) * System.Math.Exp(-poissons_ratio)

    End Function

    ''' <summary>
    ''' Calculating insitu break radius
    ''' </summary>
    Public Shared Function InsituBreakRadiusCalculation(ByVal minimum_break_radius As Double,
                                                        ByVal borehole_radius As Double,
                                                        ByVal intrinsic_borehole_pressure As Double,
                                                        ByVal insitu_tensile_strength As Double,
                                                        ByVal stiffness_factor As Double,
                                                        ByVal fracture_index As Double) As Double

        Dim br_radius As Double 'In meters
        Dim i_det_pressure As Double

        br_radius = Length.Convert(borehole_radius, Length.Unit.Millimeters, Length.Unit.Meters)
        ' Despite the variable name, this is the borehole pressure converted from gigapascals to
        ' megapascals; insitu_tensile_strength must be in megapascals to match.
        i_det_pressure = Pressure.Convert(intrinsic_borehole_pressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal)

        ' Adds an increment to the minimum radius; the fracture index is scaled by 1/100 inside
        ' the exponent, so an index of 50 multiplies by e^−0.5 ≈ 0.607. Example: minimum 0.78 m, r
        ' 0.1 m, P 5 GPa, σ 10 MPa, stiffness 1, index 50 gives 0.78 + 0.1 × √501 × 0.607 ≈ 2.14
        ' m.
        Return minimum_break_radius + br_radius * System.Math.Sqrt((i_det_pressure + insitu_tensile_strength) / insitu_tensile_strength) *
                stiffness_factor * System.Math.Exp(-fracture_index / 100.0)

    End Function

    ''' <summary>
    ''' Calculating maximum break radius
    ''' </summary>
    Public Shared Function MaximumBreakRadiusCalculation(ByVal minimum_break_radius As Double,
                                                         ByVal borehole_radius As Double,
                                                         ByVal intrinsic_borehole_pressure As Double,
                                                         ByVal dynamic_tensile_strength As Double,
                                                         ByVal stiffness_factor As Double,
                                                         ByVal fracture_index As Double) As Double

        Dim br_radius As Double 'In meters
        Dim i_det_pressure As Double

        br_radius = Length.Convert(borehole_radius, Length.Unit.Millimeters, Length.Unit.Meters)
        i_det_pressure = Pressure.Convert(intrinsic_borehole_pressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal)

        ' Same form as the in-situ calculation with the dynamic tensile strength in place of the
        ' in-situ one; a smaller strength raises (P+σ)/σ and so the added radius. The strength is
        ' a divisor and must be nonzero.
        Return minimum_break_radius + br_radius * System.Math.Sqrt((i_det_pressure + dynamic_tensile_strength) / dynamic_tensile_strength) *
               stiffness_factor * System.Math.Exp(-fracture_index / 100.0)

    End Function

    ''' <summary>
    ''' Returns (D/(2√2))·√(((P−σc)/σc)·e^(1−E/Emid)·(1/k)·(rate/decay)) in metres, where D is the
    ''' diameter in metres; D/(2√2) equals the borehole radius over √2.
    ''' </summary>
    Public Shared Function CalculateCrushZoneRadius(ByVal BoreholeDiameter As Double,
                                                    ByVal IntrinsicDetonationPressure As Double,
                                                    ByVal DynamicCompressiveStrength As Double,
                                                    ByVal DecayFactorDynamicPoissonsRatioIndex As Double,
                                                    ByVal BreakRate As Double,
                                                    ByVal EInternal As Double,
                                                    ByVal EInternalMidRange As Double,
                                                    ByVal DecayFactor As Double) As Double
        Dim borehole_radius As Double 'In meters
        Dim BoreholeDiameter_Meters As Double
        Dim intrinsicDetPressure As Double

        borehole_radius = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) / 2 'convert the diameter to the radius, then from mm into Meters
        BoreholeDiameter_Meters = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) 'Convert the diameter into meters
        intrinsicDetPressure = Pressure.Convert(IntrinsicDetonationPressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal) 'Convert from GPa into Mpa

        ' Any negative argument yields NaN; zero passes this test and is handled by the divisor
        ' checks that follow.
        If BoreholeDiameter < 0 OrElse IntrinsicDetonationPressure < 0 OrElse
           DynamicCompressiveStrength < 0 OrElse DecayFactorDynamicPoissonsRatioIndex < 0 OrElse
           BreakRate < 0 OrElse EInternal < 0 OrElse EInternalMidRange < 0 OrElse DecayFactor < 0 Then
            Return Double.NaN
        End If

        'If DynamicCompressiveStrength Is Zero, return NaN
        If DynamicCompressiveStrength = 0.0 Then
            Return Double.NaN
        End If

        'If EInternalMidRange, DecayFactorDynamicPoissonsRatioIndex Or DecayFactor Is Zero, return NaN
        If EInternalMidRange = 0.0 OrElse DecayFactorDynamicPoissonsRatioIndex = 0.0 OrElse
            DecayFactor = 0.0 Then
            Return Double.NaN
        End If

        ' When the converted pressure is below the strength the product under the root is negative
        ' and System.Math.Sqrt returns NaN. Example: D 200 mm (0.2 m), P 10 GPa, σc 100 MPa, E
        ' equal to Emid so e^0 = 1, k 1 and rate equal to decay gives 0.0707 × √99 ≈ 0.704 m. E
        ' twice Emid would scale the root's argument by e^−1 ≈ 0.368.
        Return (BoreholeDiameter_Meters / (2 * System.Math.Sqrt(2))) *
            System.Math.Sqrt(((intrinsicDetPressure - DynamicCompressiveStrength) / DynamicCompressiveStrength) *
           (System.Math.E ^ (1 - EInternal / EInternalMidRange)) * (1 / DecayFactorDynamicPoissonsRatioIndex) * (BreakRate / DecayFactor))
    End Function

    Public Shared Function CalculateShatterZoneRadius(ByVal crushZoneRadius As Double,
                                                      ByVal BoreholeDiameter As Double,
                                                      ByVal DynamicBoreholePressure As Double,
                                                      ByVal DynamicTensileStrength As Double,
                                                      ByVal DynamicCompressiveStrength As Double,
                                                      ByVal DecayFactorDynamicPoissonsRatioIndex As Double,
                                                      ByVal BreakRate As Double,
                                                      ByVal EInternal As Double,
                                                      ByVal EInternalMidRange As Double,
                                                      ByVal DecayFactor As Double) As Double
        Dim borehole_radius As Double 'In meters
        Dim BoreholeDiameter_Meters As Double
        Dim DynamicBoreholePressure_Megapascals As Double

        borehole_radius = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) / 2 'Convert to Meters by dividing by 2
        BoreholeDiameter_Meters = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) 'Convert from mm into Meters
        DynamicBoreholePressure_Megapascals = Pressure.Convert(DynamicBoreholePressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal) 'Convert from GPa into Mpa

        ' Unlike the crush zone, the incoming crushZoneRadius is validated too, so a NaN-free
        ' negative radius from a caller is turned into NaN here.
        If crushZoneRadius < 0 OrElse BoreholeDiameter < 0 OrElse DynamicBoreholePressure < 0 OrElse
            DynamicTensileStrength < 0 OrElse DynamicCompressiveStrength < 0 OrElse DecayFactorDynamicPoissonsRatioIndex < 0 OrElse
            BreakRate < 0 OrElse EInternal < 0 OrElse EInternalMidRange < 0 OrElse DecayFactor < 0 Then
            Return Double.NaN
        End If
        'If DynamicCompressiveStrength Is Zero, Or EInternalMidRange, DecayFactorDynamicPoissonsRatioIndex Or DecayFactor Is Zero, return NaN
        If DynamicCompressiveStrength = 0.0 OrElse EInternalMidRange = 0.0 OrElse DecayFactorDynamicPoissonsRatioIndex = 0.0 OrElse
            DecayFactor = 0.0 Then
            Return Double.NaN
        End If

        ' The pressure is reduced by the tensile strength but divided by the compressive strength.
        ' Example: crush 0.70 m, D 0.2 m, P 5 GPa (5000 MPa), σt 20, σc 100, other factors neutral
        ' gives 0.70 + 0.0707 × √49.8 ≈ 1.20 m.
        Return crushZoneRadius + ((BoreholeDiameter_Meters / (2 * System.Math.Sqrt(2))) *
               System.Math.Sqrt(((DynamicBoreholePressure_Megapascals - DynamicTensileStrength) / DynamicCompressiveStrength) *
               (System.Math.E ^ (1 - EInternal / EInternalMidRange)) * (1 / DecayFactorDynamicPoissonsRatioIndex) * (BreakRate / DecayFactor)))
    End Function

    Public Shared Function CalculateMinBreakRadius(ByVal ShatterZoneRadius As Double,
                                                   ByVal BoreholeDiameter As Double,
                                                   ByVal DynamicBoreholePressure As Double,
                                                   ByVal DynamicTensileStrength As Double,
                                                   ByVal StaticCompressiveStrength As Double,
                                                   ByVal DecayFactorDynamicPoissonsRatioIndex As Double,
                                                   ByVal BreakRate As Double,
                                                   ByVal EInternal As Double,
                                                   ByVal EInternalMidRange As Double,
                                                   ByVal DecayFactor As Double) As Double

        Dim borehole_radius As Double 'In meters
        Dim BoreholeDiameter_Meters As Double
        Dim DynamicBoreholePressure_Megapascals As Double

        borehole_radius = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) / 2 'Convert to Meters
        BoreholeDiameter_Meters = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) 'Convert from mm into Meters
        DynamicBoreholePressure_Megapascals = Pressure.Convert(DynamicBoreholePressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal) 'Convert from GPa into Mpa

        If BoreholeDiameter < 0 OrElse DynamicBoreholePressure < 0 OrElse
           DynamicTensileStrength < 0 OrElse StaticCompressiveStrength < 0 OrElse DecayFactorDynamicPoissonsRatioIndex < 0 OrElse
           BreakRate < 0 OrElse EInternal < 0 OrElse EInternalMidRange < 0 OrElse DecayFactor < 0 Then
            Return Double.NaN
        End If
        'If StaticCompressiveStrength Is Zero, Or EInternalMidRange, DecayFactorDynamicPoissonsRatioIndex Or DecayFactor Is Zero, return NaN
        If StaticCompressiveStrength = 0.0 OrElse EInternalMidRange = 0.0 OrElse DecayFactorDynamicPoissonsRatioIndex = 0.0 OrElse
            DecayFactor = 0.0 Then
            Return Double.NaN
        End If

        ' Same increment as the shatter zone with the static compressive strength as divisor,
        ' added onto the shatter radius; a pressure below the tensile strength makes the root NaN.
        Return ShatterZoneRadius + ((BoreholeDiameter_Meters / (2 * System.Math.Sqrt(2))) * System.Math.Sqrt(((DynamicBoreholePressure_Megapascals - DynamicTensileStrength) / StaticCompressiveStrength) *
                (System.Math.E ^ (1 - EInternal / EInternalMidRange)) * (1 / DecayFactorDynamicPoissonsRatioIndex) * (BreakRate / DecayFactor)))

    End Function

    Public Shared Function CalculatePatternBreakRadius(ByVal MinimumBreakRadius As Double,
                                                       ByVal BoreholeDiameter As Double,
                                                       ByVal DynamicBoreholePressure As Double,
                                                       ByVal DynamicTensileStrength As Double,
                                                       ByVal StaticTensileStrength As Double,
                                                       ByVal DecayFactorDynamicPoissonsRatioIndex As Double,
                                                       ByVal BreakRate As Double,
                                                       ByVal EInternal As Double,
                                                       ByVal EInternalMidRange As Double,
                                                       ByVal DecayFactor As Double) As Double

        Dim borehole_radius As Double 'In meters
        Dim DynamicBoreholePressure_Megapascals As Double

        ' No halving here: this holds the whole diameter in metres, so the D/(2√2) term below
        ' matches the diameter term of the other zone formulas.
        borehole_radius = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) 'Converting from mm into Meters
        DynamicBoreholePressure_Megapascals = Pressure.Convert(DynamicBoreholePressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal) 'Convert from GPa into Mpa

        If BoreholeDiameter < 0 OrElse DynamicBoreholePressure < 0 OrElse
            DynamicTensileStrength < 0 OrElse DecayFactorDynamicPoissonsRatioIndex < 0 OrElse DecayFactor < 0 OrElse
            EInternal < 0 OrElse EInternalMidRange < 0 OrElse BreakRate < 0 Then
            Return Double.NaN
        End If
        'If DynamicTensileStrength Or StaticTensileStrength Is Zero, Or EInternalMidRange, DecayFactorDynamicPoissonsRatioIndex Or DecayFactor Is Zero, return NaN
        If DynamicTensileStrength = 0.0 OrElse StaticTensileStrength = 0.0 OrElse EInternalMidRange = 0.0 OrElse DecayFactorDynamicPoissonsRatioIndex = 0.0 OrElse
            DecayFactor = 0.0 Then
            Return Double.NaN
        End If

        ' Adds to the minimum break radius with the static tensile strength as divisor. Example:
        ' minimum 1.5 m, D 0.2 m, P 5 GPa, σt dynamic 20 and static 10, neutral factors gives 1.5
        ' + 0.0707 × √498 ≈ 3.08 m.
        Return MinimumBreakRadius + ((borehole_radius / (2 * System.Math.Sqrt(2))) * System.Math.Sqrt(((DynamicBoreholePressure_Megapascals - DynamicTensileStrength) / StaticTensileStrength) *
               (System.Math.E ^ (1 - EInternal / EInternalMidRange)) * (1 / DecayFactorDynamicPoissonsRatioIndex) * (BreakRate / DecayFactor)))

    End Function

    Public Shared Function CalculateMaxBreakRadius(ByVal PatternBreakRadius As Double,
                                                   ByVal BoreholeDiameter As Double,
                                                   ByVal DynamicBoreholePressure As Double,
                                                   ByVal StaticTensileStrength As Double,
                                                   ByVal DecayFactorDynamicPoissonsRatioIndex As Double,
                                                   ByVal BreakRate As Double,
                                                   ByVal EInternal As Double,
                                                   ByVal EInternalMidRange As Double,
                                                   ByVal DecayFactor As Double) As Double

        Dim BoreholeDiameter_Meters As Double
        Dim borehole_radius As Double 'In meters
        Dim DynamicBoreholePressure_Megapascals As Double
        Dim patternSpacing As Double 'In Meters

        BoreholeDiameter_Meters = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters)
        DynamicBoreholePressure_Megapascals = Pressure.Convert(DynamicBoreholePressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal) 'Convert from GPa into Mpa

        If BoreholeDiameter < 0 OrElse DynamicBoreholePressure < 0 OrElse
           StaticTensileStrength < 0 OrElse DecayFactorDynamicPoissonsRatioIndex < 0 OrElse DecayFactor < 0 OrElse
           EInternal < 0 OrElse EInternalMidRange < 0 OrElse BreakRate < 0 Then
            Return Double.NaN
        End If
        'If StaticTensileStrength Is Zero, Or EInternalMidRange, DecayFactorDynamicPoissonsRatioIndex Or DecayFactor Is Zero, return NaN
        If StaticTensileStrength = 0.0 OrElse EInternalMidRange = 0.0 OrElse DecayFactorDynamicPoissonsRatioIndex = 0.0 OrElse
            DecayFactor = 0.0 Then
            Return Double.NaN
        End If
        borehole_radius = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) / 2 'Converts to Meters by dividing by 2

        patternSpacing = (BoreholeDiameter_Meters / (2 * System.Math.Sqrt(2))) * System.Math.Sqrt(((DynamicBoreholePressure_Megapascals - StaticTensileStrength) / StaticTensileStrength) *
           (System.Math.E ^ (1 - EInternal / EInternalMidRange)) * (1 / DecayFactorDynamicPoissonsRatioIndex) * (BreakRate / DecayFactor))
        ' The static tensile strength is both subtracted and divided, so the ratio is P/σ − 1.
        ' Example: D 0.2 m, P 5000 MPa, σ 10 with neutral factors gives an increment of 0.0707 ×
        ' √499 ≈ 1.58 m added to the pattern break radius.
        Return PatternBreakRadius + ((BoreholeDiameter_Meters / (2 * System.Math.Sqrt(2))) * System.Math.Sqrt(((DynamicBoreholePressure_Megapascals - StaticTensileStrength) / StaticTensileStrength) *
           (System.Math.E ^ (1 - EInternal / EInternalMidRange)) * (1 / DecayFactorDynamicPoissonsRatioIndex) * (BreakRate / DecayFactor)))

    End Function

    Public Shared Function getBreak(ByVal BoreholeDiameter As Double,
                                    ByVal DynamicBoreholePressure As Double,
                                    ByVal ts As Double,
                                    ByVal DecayFactorDynamicPoissonsRatioIndex As Double,
                                    ByVal BreakRate As Double) As Double

        Dim borehole_radius As Double 'In meters
        Dim intrinsicDetPressure As Double

        ' Halves the converted diameter, so 200 mm gives a radius of 0.1 m.
        borehole_radius = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) / 2
        intrinsicDetPressure = Pressure.Convert(DynamicBoreholePressure, Pressure.unit.gigaPascal, Pressure.unit.megaPascal)

        If BoreholeDiameter < 0 OrElse DynamicBoreholePressure < 0 OrElse ts < 0 OrElse
            DecayFactorDynamicPoissonsRatioIndex < 0 OrElse BreakRate < 0 Then
            Return Double.NaN
        End If

        ' ts is a divisor in the formula below, so zero is rejected before it is used.
        If ts = 0 Then
            Return Double.NaN
        Else
            ' VB evaluates / and * left to right, so this is ((P+ts)/(12·ts))·k·rate under the
            ' root. Example: r 0.1 m, P 5 GPa (5000 MPa), ts 10, k 1, rate 1 gives 0.1 ×
            ' √(5010/120) ≈ 0.646 m.
            Return borehole_radius * System.Math.Sqrt((intrinsicDetPressure + ts) / (12 * ts) * DecayFactorDynamicPoissonsRatioIndex * BreakRate)
        End If

    End Function

    ''' <summary>
    ''' No unit conversion or validation is applied, so the spacing comes back in whatever length
    ''' unit the break radius was given in.
    ''' </summary>
    Public Shared Function CalculatePatternSpacing(ByVal patternBreakRadius As Double,
                                                   ByVal SBRatio As Double) As Double

        ' With SBRatio = S/B, a pattern S × B = S²/SBRatio covering πR² needs S = √(πR²·SBRatio).
        ' Example: R = 1 and SBRatio 1.25 give ≈ 1.982.
        Return System.Math.Sqrt(System.Math.PI * patternBreakRadius ^ 2 * SBRatio)
    End Function

    Public Shared Function CalculatePatternBurden(ByVal PatternSpacing As Double,
                                                  ByVal SBRatio As Double) As Double

        ' Burden follows from SBRatio = S/B; continuing the spacing example, 1.982 / 1.25 ≈ 1.586.
        ' SBRatio must be nonzero.
        Return PatternSpacing / SBRatio
    End Function

    Public Shared Function CalculateEquivalentPatternBurden(ByVal patternBreakRadius As Double,
                                                            ByVal SBRatio As Double) As Double

        ' Solves B·(B·SBRatio) = πR² for the burden directly from the break radius; R 1 and
        ' SBRatio 1.25 give √(π/1.25) ≈ 1.585, agreeing with the spacing-then-burden path.
        Return System.Math.Sqrt(System.Math.PI * patternBreakRadius ^ 2 / SBRatio)
    End Function

    Public Shared Function CalculateEquivalentPatternSpacing(ByVal patternBurden As Double,
                                                             ByVal SBRatio As Double) As Double

        ' Inverse of the burden relation: 1.585 × 1.25 ≈ 1.982, matching CalculatePatternSpacing
        ' for the same radius and ratio.
        Return patternBurden * SBRatio
    End Function

    Public Shared Function CalculateTonnage(ByVal patternBreakRadius As Double,
                                           ByVal chargeLength As Double,
                                           ByVal rockdensity As Double) As Double
        ' Negative values yield NaN; zeros pass and simply give a tonnage of 0.
        If patternBreakRadius < 0 OrElse chargeLength < 0 OrElse rockdensity < 0 Then
            Return Double.NaN
        End If
        ' Mass of a rock cylinder πR²L; R and L must be in metres for the
        ' kilograms-per-cubic-metre density to give kilograms. Example: R 1 m, L 10 m, 2.7 g/cc
        ' (2700 kg/m³) gives about 84823 kg, or 84.8 tonnes.
        Return Weight.Convert(System.Math.PI * patternBreakRadius ^ 2 * chargeLength * Density.Convert(rockdensity, Density.unit.GramsPerCC, Density.unit.KgPerCubicMeter),
           Weight.unit.kilogram,
           Weight.unit.tonne)
    End Function

    Public Shared Function CalculatePowderFactor(ByVal BoreholeDiameter As Double, ByVal explosivedensity As Double, ByVal distanceAlongBorehole As Double, ByVal breakradius As Double) As Double


        Dim chargeVolume As Double      '   Volume of the explosive charge in Meter Cubed
        Dim borehole_radius As Double   '   radius of the borehole measured in Meters
        Dim bdensity As Double

        bdensity = Density.Convert(explosivedensity, Density.unit.GramsPerCC, Density.unit.KgPerCubicMeter)
        borehole_radius = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) / 2

        ' Volume of a cylinder of charge filling the borehole over the given length, in cubic
        ' metres when that length is in metres.
        chargeVolume = System.Math.PI * borehole_radius ^ 2 * distanceAlongBorehole
        Dim bPowder As Double
        Dim brVolume2 As Double
        Dim pFactor As Double

        ' Explosive mass in kilograms: density in kilograms per cubic metre times charge volume.
        bPowder = bdensity * chargeVolume
        brVolume2 = (breakradius ^ 2) * System.Math.PI * distanceAlongBorehole
        pFactor = bPowder / brVolume2

        ' Kilograms of explosive per cubic metre of rock; the length appears in both volumes and
        ' cancels, leaving ρ·r²/R². Example: D 200 mm, 1.2 g/cc, R 2 m gives 1200 × 0.01 / 4 = 3
        ' kg/m³. Length and break radius must be nonzero since both sit in the divisor.
        Return bPowder / brVolume2

    End Function

    Public Shared Function CalculatePowderWeightFactor(ByVal BoreholeDiameter As Double, ByVal explosivedensity As Double, ByVal distanceAlongBorehole As Double, ByVal breakradius As Double, ByVal oreDensity As Double) As Double

        Dim chargeVolume As Double
        Dim brVolume As Double          '   Volume of the Rock that the break will take place in
        Dim oredens As Double           '   Density of the ore in Tonnes per Cubic Meter

        oredens = Density.Convert(oreDensity, Density.unit.GramsPerCC, Density.unit.TonnesPerCubicMeter)
        Dim bPowder As Double
        ' Despite its name, this holds the explosive mass in kilograms; halving the diameter
        ' before conversion gives the same radius as converting first.
        chargeVolume = Density.Convert(explosivedensity, Density.unit.GramsPerCC, Density.unit.KgPerCubicMeter) * System.Math.PI * (Length.Convert(BoreholeDiameter / 2, Length.Unit.Millimeters, Length.Unit.Meters) ^ 2) * distanceAlongBorehole
        brVolume = (breakradius ^ 2) * System.Math.PI * distanceAlongBorehole

        ' Despite its name, this holds the rock mass in tonnes, since the ore density was
        ' converted to tonnes per cubic metre.
        bPowder = brVolume * oredens
        ' Kilograms of explosive per tonne of rock. Example: r 0.1 m, 1.2 g/cc, R 2 m, ore 2.7
        ' g/cc gives 1200 × 0.01 / (4 × 2.7) ≈ 1.11 kg/t.
        Return chargeVolume / bPowder

    End Function

    Public Shared Function CalculateEnergyFactor(ByVal BoreholeDiameter As Double,
                                                 ByVal explosiveDensity As Double,
                                                 ByVal explosiveEnergy As Double,
                                                 ByVal distanceAlongBorehole As Double,
                                                 ByVal breakradius As Double,
                                                 ByVal vod As Double,
                                                 ByVal idealvod As Double) As Double

        Dim borehole_radius As Double   '   radius of the borehole measured in Meters
        Dim brVolume As Double          '   Volume of the Rock that the break will take place in
        Dim bdensity As Double
        Dim eEnergy As Double          '   Energy of explosive in mJ/Kg
        Dim energyF As Double
        Dim businessEfficiency As Double
        Dim energyPerVolume As Double

        If BoreholeDiameter < 0 OrElse explosiveDensity < 0 OrElse explosiveEnergy < 0 OrElse
           distanceAlongBorehole < 0 OrElse breakradius < 0 Then
            Return Double.NaN
        End If
        ' Both values enter the rock-volume divisor, so zero would divide by zero.
        If distanceAlongBorehole = 0 OrElse breakradius = 0 Then Return Double.NaN
        bdensity = Density.Convert(explosiveDensity, Density.unit.GramsPerCC, Density.unit.KgPerCubicMeter)
        borehole_radius = Length.Convert(BoreholeDiameter, Length.Unit.Millimeters, Length.Unit.Meters) / 2
        ' Specific energy arrives in calories per gram and is converted to the per-kilogram unit
        ' used in the product below.
        eEnergy = WeightEnergy.Convert(explosiveEnergy, WeightEnergy.unit.calPerg, WeightEnergy.unit.mJPerKg)
        ' Explosive mass times specific energy, scaled by the square of the measured-to-ideal
        ' detonation velocity ratio; a velocity at 90% of ideal keeps 0.81 of the energy. idealvod
        ' is a divisor and must be nonzero.
        energyF = (bdensity * System.Math.PI * (borehole_radius ^ 2) * distanceAlongBorehole * eEnergy * (vod / idealvod) ^ 2)
        brVolume = (breakradius ^ 2) * System.Math.PI * distanceAlongBorehole
        businessEfficiency = WeightEnergy.Convert(1, WeightEnergy.unit.calPerg, WeightEnergy.unit.mJPerKg)
        energyPerVolume = energyF / brVolume

        ' Energy per cubic metre of rock; the length cancels as in the powder factor, so the
        ' result depends on densities, energy, the velocity ratio and the two radii.
        Return energyF / brVolume
    End Function
End Class
End Namespace
