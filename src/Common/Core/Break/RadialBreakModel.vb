' Derives a set of nested break radii around one loaded blast hole from the properties of the
' explosive and the rock, and exposes them as read-only values. The constructor stores its inputs
' and then runs a single calculation chain. The chain first works out rock and explosive factors
' shared by every step, then computes five radii in sequence, from crush zone outward to maximum
' break. Each radius takes the previous one as its starting point.
Imports ZaltaLor.Common.Core.Calculations.BreakCalculations
Imports ZaltaLor.Common.Core.Calculations.RockCalculations

Namespace Common.Core.Break
Public Class RadialBreakModel

    Private _pattern As BasicPattern
    Private _explosive As LoadedExplosive
    Private _rock As Rock
    Private _bulkInternalEnergy As Double
    Private _bulkInternalEnergyMidRange As Double
    Private _crushZoneRadius As Double
    Private _shatterZoneRadius As Double
    Private _minimumBreakRadius As Double
    Private _patternBreakRadius As Double
    Private _maximumBreakRadius As Double

#Region "Properties"
    Public ReadOnly Property Pattern As BasicPattern
        Get
            Return _pattern
        End Get
    End Property

    Public ReadOnly Property Explosive As LoadedExplosive
        Get
            Return _explosive
        End Get
    End Property

    Public ReadOnly Property Rock As Rock
        Get
            Return _rock
        End Get
    End Property

    Public ReadOnly Property BulkInternalEnergy As Double
        Get
            Return _bulkInternalEnergy
        End Get
    End Property

    Public ReadOnly Property BulkInternalEnergyMidRange As Double
        Get
            Return _bulkInternalEnergyMidRange
        End Get
    End Property

    Public ReadOnly Property CrushZoneRadius As Double
        Get
            Return _crushZoneRadius
        End Get
    End Property

    Public ReadOnly Property ShatterZoneRadius As Double
        Get
            Return _shatterZoneRadius
        End Get
    End Property

    ''' <summary>
    ''' Radius to an absolute zero tensile stress
    ''' </summary>
    '''
    Public ReadOnly Property MinimumBreakRadius As Double
        Get
            Return _minimumBreakRadius
        End Get
    End Property

    ''' <summary>
    ''' Radius to smallest drill pattern spacing
    ''' </summary>
    '''
    Public ReadOnly Property PatternBreakRadius As Double
        Get
            Return _patternBreakRadius
        End Get
    End Property

    ''' <summary>
    ''' Radius to position where rock wall tensile strength is overcome,
    ''' and would be peak particle velocity is dissipated for the rock-air boundary
    ''' </summary>
    '''
    Public ReadOnly Property MaximumBreakRadius As Double
        Get
            Return _maximumBreakRadius
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Results are ready as soon as construction ends. The explosive and rock must be non-null
    ''' because their members are read here and in the calculation.
    ''' </summary>
    Public Sub New(pattern As BasicPattern, explosive As LoadedExplosive, rock As Rock)
        _pattern = pattern
        _explosive = explosive
        _rock = rock
        ' These two energy fields are copied once here. CalculateRadialBreakModel reads the
        ' energies straight from Explosive and never writes these fields, so rerunning it leaves
        ' them as first captured.
        _bulkInternalEnergy = explosive.InternalEnergy
        _bulkInternalEnergyMidRange = explosive.BulkInternalEnergyMidRange
        CalculateRadialBreakModel()
    End Sub

    ''' <summary>
    ''' Order matters because each call passes the radius just computed into the next: crush, then
    ''' shatter, minimum, pattern and maximum. Moving a step ahead of the one it depends on would
    ''' feed it a zero radius. The strength used changes outward, from dynamic compressive for the
    ''' crush zone to static tensile alone for the maximum radius.
    ''' </summary>
    Private Sub CalculateRadialBreakModel()
        Dim poissonDecay As Double
        Dim velocityRatio As Double
        Dim breakRate As Double
        Dim decayFactor As Double

        poissonDecay = PoissonratioDecayFactorCalculation(Me.Rock.PoissonsRatio)
        ' This is detonation velocity over rock P-wave velocity. For example, 5000 over 4000 gives
        ' 1.25. A zero P-wave velocity gives Infinity or NaN in Double division rather than an
        ' exception, and that value then reaches every radius through breakRate.
        velocityRatio = Me.Explosive.DetonationVelocity / Me.Rock.PWaveVelocity

        ' breakRate and decayFactor depend only on the rock and the velocity ratio. They are
        ' computed once and shared unchanged by all five radius calculations.
        breakRate = BreakRateCalculation(Me.Rock.FractureIndex, Me.Rock.PoissonsRatio, velocityRatio)
        decayFactor = DecayFactorCalculation(Me.Rock.FractureIndex, Me.Rock.PoissonsRatio)

        _crushZoneRadius = CalculateCrushZoneRadius(Me.Explosive.LoadedDiameter, Me.Explosive.DetonationPressure,
                                                    Me.Rock.DynamicCompressiveStrength, poissonDecay, breakRate,
                                                    Me.Explosive.InternalEnergy, Me.Explosive.BulkInternalEnergyMidRange,
                                                    decayFactor)

        _shatterZoneRadius = CalculateShatterZoneRadius(_crushZoneRadius, Me.Explosive.LoadedDiameter,
                                                        Me.Explosive.ThermoChemicalPressure, Me.Rock.DynamicTensileStrength,
                                                        Me.Rock.DynamicCompressiveStrength, poissonDecay, breakRate,
                                                        Me.Explosive.InternalEnergy, Me.Explosive.BulkInternalEnergyMidRange,
                                                        decayFactor)

        ' The minimum break radius pairs dynamic tensile strength with static compressive
        ' strength. The shatter zone step used the dynamic compressive value instead.
        _minimumBreakRadius = CalculateMinBreakRadius(_shatterZoneRadius, Me.Explosive.LoadedDiameter,
                                                      Me.Explosive.ThermoChemicalPressure, Me.Rock.DynamicTensileStrength,
                                                      Me.Rock.StaticCompressiveStrength, poissonDecay, breakRate,
                                                      Me.Explosive.InternalEnergy, Me.Explosive.BulkInternalEnergyMidRange,
                                                      decayFactor)

        _patternBreakRadius = CalculatePatternBreakRadius(_minimumBreakRadius, Me.Explosive.LoadedDiameter,
                                                          Me.Explosive.ThermoChemicalPressure, Me.Rock.DynamicTensileStrength,
                                                          Me.Rock.StaticTensileStrength, poissonDecay, breakRate,
                                                          Me.Explosive.InternalEnergy, Me.Explosive.BulkInternalEnergyMidRange,
                                                          decayFactor)

        ' PatternBreakRadius returns _patternBreakRadius, which was assigned just above, so it is
        ' the same value the other steps pass as a field.
        _maximumBreakRadius = CalculateMaxBreakRadius(PatternBreakRadius, Me.Explosive.LoadedDiameter,
                                                      Me.Explosive.ThermoChemicalPressure, Me.Rock.StaticTensileStrength,
                                                      poissonDecay, breakRate,
                                                      Me.Explosive.InternalEnergy, Me.Explosive.BulkInternalEnergyMidRange,
                                                      decayFactor)
    End Sub

    ''' <summary>
    ''' This reruns the whole chain from the crush zone outward against whatever the stored
    ''' explosive and rock currently report.
    ''' </summary>
    Private Sub Recalculate()
        CalculateRadialBreakModel()
    End Sub
End Class
End Namespace
