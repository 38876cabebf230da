' Takes a pattern, loaded explosive and rock and, in the constructor, derives a fixed set of
' results for five radii from RadialBreakModel: crush zone, shatter zone, minimum, pattern and
' maximum break. Each radius becomes a cylinder volume over the UnitCharge length, and from that a
' tonnage, powder factors per volume and per tonne, an energy per volume and an equivalent burden
' and spacing. The private setters run in that order because each later one divides by values an
' earlier one stored. A shared helper builds variants of a model with the rock's tensile strength
' scaled.
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Extensions

Namespace Common.Core.Break
<System.ComponentModel.LicenseProvider(GetType(j.gg))>
Public Class BreakModel2

    ''' <summary>
    ''' Returns variation on the break model where the rock variaiton is at levels determined by standard deviations.
    ''' This is +1 std dev for strength and -1 std dev for strength, and so on.
    ''' </summary>
    Public Shared Function VaryingBreakModels(bm As BreakModel2) As Dictionary(Of String, BreakModel2)
        ' Five entries result: multipliers 0.7, 0.85, 1.15 and 1.3 on tensile strength, plus the
        ' original model under the resource key; a strength of 10 gives 7, 8.5, 10, 11.5 and 13.
        ' All five share bm's Pattern and Explosive objects, and a Nothing bm fails with a
        ' NullReferenceException at the first property read.
        Dim ret As New Dictionary(Of String, BreakModel2)

        ret("StrengthMinus2StdDev_MinusStrain") = New BreakModel2(bm.Pattern, bm.Explosive, CreateRockVariation(bm.Rock, 0.7))
        ret("StrengthMinus1StdDev_MinusStrain") = New BreakModel2(bm.Pattern, bm.Explosive, CreateRockVariation(bm.Rock, 0.85))
        ' The mean entry is bm itself rather than a rebuilt model, so its results are exactly
        ' those already computed.
        ret(My.Resources.str_Mean) = bm
        ret("StrengthPlus1StdDev_PlusStrain") = New BreakModel2(bm.Pattern, bm.Explosive, CreateRockVariation(bm.Rock, 1.15))
        ret("StrengthPlus2StdDev_PlusStrain") = New BreakModel2(bm.Pattern, bm.Explosive, CreateRockVariation(bm.Rock, 1.3))

        Return ret
    End Function

    Public Shared Function CreateRockVariation(ByVal base_rock As Rock, ByVal strength_value_multiplier As Double) As Rock
        Dim ret_rock As Rock, variation_rock As Rock
        ' Only the clone's StaticTensileStrength is scaled and written; every other rock property
        ' is whatever Clone returned.
        variation_rock = base_rock.Clone
        variation_rock.StaticTensileStrength = strength_value_multiplier * variation_rock.StaticTensileStrength
        ' UpdateCalculations is called after the strength change so that it works from the scaled
        ' value.
        ZaltaLor.Common.Core.Rock.UpdateCalculations(variation_rock)
        ret_rock = variation_rock

        Return ret_rock
    End Function

    Public ReadOnly Property Pattern As BasicPattern
    Public ReadOnly Property Explosive As LoadedExplosive
    Public ReadOnly Property Rock As Rock

    ''' <summary>
    ''' Both are set in CalculateBreakModel, and every derived figure below is computed from them.
    ''' </summary>
    Public ReadOnly Property RadialBreakModel As RadialBreakModel
    Public ReadOnly Property UnitCharge As UnitCharge

    Public ReadOnly Property CrushZoneVolume As Double
    Public ReadOnly Property CrushZoneTonnage As Double
    Public ReadOnly Property ShatterZoneVolume As Double
    Public ReadOnly Property ShatterZoneTonnage As Double
    Public ReadOnly Property MinimumBreakVolume As Double
    Public ReadOnly Property MinimumBreakTonnage As Double
    Public ReadOnly Property PatternBreakVolume As Double
    Public ReadOnly Property PatternBreakTonnage As Double
    Public ReadOnly Property MaximumBreakVolume As Double
    Public ReadOnly Property MaximumBreakTonnage As Double

    Private Sub SetBreakVolumesForPatternCharges()

        ' Each volume is a cylinder, length times pi times radius squared; a charge 10 long with
        ' radius 1 gives about 31.42.
        _CrushZoneVolume = UnitCharge.Length * System.Math.PI * System.Math.Pow(RadialBreakModel.CrushZoneRadius, 2)
        _ShatterZoneVolume = UnitCharge.Length * System.Math.PI * System.Math.Pow(RadialBreakModel.ShatterZoneRadius, 2)
        _MinimumBreakVolume = UnitCharge.Length * System.Math.PI * System.Math.Pow(RadialBreakModel.MinimumBreakRadius, 2)
        _PatternBreakVolume = UnitCharge.Length * System.Math.PI * System.Math.Pow(RadialBreakModel.PatternBreakRadius, 2)
        _MaximumBreakVolume = UnitCharge.Length * System.Math.PI * System.Math.Pow(RadialBreakModel.MaximumBreakRadius, 2)

        ' Grams per cubic centimetre and tonnes per cubic metre are numerically equal, so a
        ' density of 2.6 stays 2.6, and a volume of 31.42 becomes about 81.7 in tonnage.
        Dim tonnesPerCubicMeter = Density.Convert(Rock.Density, Density.unit.GramsPerCC, Density.unit.TonnesPerCubicMeter)

        _CrushZoneTonnage = CrushZoneVolume * tonnesPerCubicMeter
        _ShatterZoneTonnage = ShatterZoneVolume * tonnesPerCubicMeter
        _MinimumBreakTonnage = MinimumBreakVolume * tonnesPerCubicMeter
        _PatternBreakTonnage = PatternBreakVolume * tonnesPerCubicMeter
        _MaximumBreakTonnage = MaximumBreakVolume * tonnesPerCubicMeter

    End Sub

    Public ReadOnly Property CrushZoneVolumePowderFactor As Double
    Public ReadOnly Property ShatterZoneVolumePowderFactor As Double
    Public ReadOnly Property MinimumBreakVolumePowderFactor As Double
    Public ReadOnly Property PatternBreakVolumePowderFactor As Double
    Public ReadOnly Property MaximumBreakVolumePowderFactor As Double

    Public ReadOnly Property CrushZoneMassPowderFactor As Double
    Public ReadOnly Property ShatterZoneMassPowderFactor As Double
    Public ReadOnly Property MinimumBreakMassPowderFactor As Double
    Public ReadOnly Property PatternBreakMassPowderFactor As Double
    Public ReadOnly Property MaximumBreakMassPowderFactor As Double

    Private Sub SetBreakMassAndVolumePowderFactors()

        ' Powder factors divide charge weight by the volumes and tonnages stored by
        ' SetBreakVolumesForPatternCharges, so that must run first. A zero radius gives a zero
        ' volume, and Double division then yields infinity or NaN rather than an exception.
        _CrushZoneVolumePowderFactor = UnitCharge.Weight / CrushZoneVolume
        _ShatterZoneVolumePowderFactor = UnitCharge.Weight / ShatterZoneVolume
        _MinimumBreakVolumePowderFactor = UnitCharge.Weight / MinimumBreakVolume
        _PatternBreakVolumePowderFactor = UnitCharge.Weight / PatternBreakVolume
        _MaximumBreakVolumePowderFactor = UnitCharge.Weight / MaximumBreakVolume

        _CrushZoneMassPowderFactor = UnitCharge.Weight / CrushZoneTonnage
        _ShatterZoneMassPowderFactor = UnitCharge.Weight / ShatterZoneTonnage
        _MinimumBreakMassPowderFactor = UnitCharge.Weight / MinimumBreakTonnage
        _PatternBreakMassPowderFactor = UnitCharge.Weight / PatternBreakTonnage
        _MaximumBreakMassPowderFactor = UnitCharge.Weight / MaximumBreakTonnage

    End Sub

    Public ReadOnly Property CrushZoneBreakEnergy As Double
    Public ReadOnly Property ShatterZoneBreakEnergy As Double
    Public ReadOnly Property MinimumBreakBreakEnergy As Double
    Public ReadOnly Property PatternBreakBreakEnergy As Double
    Public ReadOnly Property MaximumBreakBreakEnergy As Double

    Private Sub SetBreakEnergies()

        ' Energy per unit volume for each zone uses the same volumes, so the same zero-radius
        ' outcome applies.
        _CrushZoneBreakEnergy = UnitCharge.Energy / CrushZoneVolume
        _ShatterZoneBreakEnergy = UnitCharge.Energy / ShatterZoneVolume
        _MinimumBreakBreakEnergy = UnitCharge.Energy / MinimumBreakVolume
        _PatternBreakBreakEnergy = UnitCharge.Energy / PatternBreakVolume
        _MaximumBreakBreakEnergy = UnitCharge.Energy / MaximumBreakVolume

    End Sub

    Public ReadOnly Property CrushZoneEquivalentPattern As EquivalentBurdenAndSpacing
    Public ReadOnly Property ShatterZoneEquivalentPattern As EquivalentBurdenAndSpacing
    Public ReadOnly Property MinimumBreakEquivalentPattern As EquivalentBurdenAndSpacing
    Public ReadOnly Property PatternBreakEquivalentPattern As EquivalentBurdenAndSpacing
    Public ReadOnly Property MaximumBreakEquivalentPattern As EquivalentBurdenAndSpacing
    Private Sub SetEquivalentBurdensAndSpacings()

        ' Every equivalent pattern reuses the pattern's own spacing-to-burden ratio and varies
        ' only the radius.
        _CrushZoneEquivalentPattern = New EquivalentBurdenAndSpacing(RadialBreakModel.CrushZoneRadius, Pattern.SpacingToBurdenRatio)
        _ShatterZoneEquivalentPattern = New EquivalentBurdenAndSpacing(RadialBreakModel.ShatterZoneRadius, Pattern.SpacingToBurdenRatio)
        _MinimumBreakEquivalentPattern = New EquivalentBurdenAndSpacing(RadialBreakModel.MinimumBreakRadius, Pattern.SpacingToBurdenRatio)
        _PatternBreakEquivalentPattern = New EquivalentBurdenAndSpacing(RadialBreakModel.PatternBreakRadius, Pattern.SpacingToBurdenRatio)
        _MaximumBreakEquivalentPattern = New EquivalentBurdenAndSpacing(RadialBreakModel.MaximumBreakRadius, Pattern.SpacingToBurdenRatio)

    End Sub

    ''' <summary>
    ''' The radial model and the unit charge are created before any setter runs, because every
    ''' setter reads them.
    ''' </summary>
    Private Sub CalculateBreakModel()
        _RadialBreakModel = New RadialBreakModel(Pattern, Explosive, Rock)
        _UnitCharge = New UnitCharge(Pattern, Rock, Explosive)

        SetBreakVolumesForPatternCharges()

        SetBreakMassAndVolumePowderFactors()
        SetBreakMassAndVolumePowderFactors()

        SetBreakEnergies()

        SetEquivalentBurdensAndSpacings()
    End Sub

    ''' <summary>
    ''' Results are computed once, here. The properties are ReadOnly and no member recomputes them,
    ''' so a different pattern, explosive or rock needs a new instance.
    ''' </summary>
    Public Sub New(ByVal current_pattern As BasicPattern, ByVal current_explosive As LoadedExplosive, ByVal current_rock As Rock)
        _Pattern = current_pattern
        _Explosive = current_explosive
        _Rock = current_rock

        CalculateBreakModel()
    End Sub

    ''' <summary>
    ''' Validated once before first use of the type, which covers both the shared helpers and the
    ''' constructor.
    ''' </summary>
    Shared Sub New()
        System.ComponentModel.LicenseManager.Validate(GetType(BreakModel2))
    End Sub

End Class
End Namespace
