' Models the slice of a loaded charge that detonates in the time a P-wave takes to cross the
' burden, and derives its size, mass, energy and impulse. The constructor stores the pattern, rock
' and explosive and calls Calculate. Calculate fills each field in dependency order: time, then
' length, then the values derived from length and time.
Imports ZaltaLor.Common.Math.Units

Namespace Common.Core.Break
Public Class UnitCharge

    Private _pattern As BasicPattern
    Private _explosive As LoadedExplosive
    Private _rock As Rock
    Private _timeToFreeFace As Double
    Private _length As Double
    Private _volume As Double
    Private _weight As Double
    Private _energy As Double
    Private _surfaceArea As Double
    Private _impulseForce As Double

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

    ''' <summary>
    ''' Time to free face
    ''' </summary>
    '''
    Public ReadOnly Property TimeToFreeFace As Double
        Get
            Return _timeToFreeFace
        End Get
    End Property

    ''' <summary>
    ''' Length of the unit charge
    ''' </summary>
    Public ReadOnly Property Length As Double
        Get
            Return _length
        End Get
    End Property

    Public ReadOnly Property Volume As Double
        Get
            Return _volume
        End Get
    End Property

    Public ReadOnly Property Weight As Double
        Get
            Return _weight
        End Get
    End Property

    Public ReadOnly Property Energy As Double
        Get
            Return _energy
        End Get
    End Property

    Public ReadOnly Property SurfaceArea As Double
        Get
            Return _surfaceArea
        End Get
    End Property

    Public ReadOnly Property ImpulseForce As Double
        Get
            Return _impulseForce
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The parameter order here is pattern, rock, explosive. RadialBreakModel takes explosive
    ''' before rock, so callers must not swap them.
    ''' </summary>
    Public Sub New(pattern As BasicPattern, rock As Rock, explosive As LoadedExplosive)
        _pattern = pattern
        _rock = rock
        _explosive = explosive
        Calculate()
    End Sub

    Private Sub Calculate()
        _timeToFreeFace = CalculateTimeToFreeFace(Me.Rock.PWaveVelocity, Pattern.Burden)

        _length = CalculateLength(_timeToFreeFace, Me.Explosive.DetonationVelocity)
        ' LoadedDiameter is treated as millimetres, so dividing by 2000 gives the radius in
        ' metres. For example, 100 mm gives 0.05 m, a cross-section of about 0.007854, and a 2 m
        ' length gives a volume of about 0.0157.
        _volume = _length * System.Math.PI * System.Math.Pow(Me.Explosive.LoadedDiameter / 2000.0, 2.0)
        ' The loaded density is converted from g/cc to kg per cubic metre so that volume times
        ' density yields a mass in kilograms.
        _weight = _volume * Density.Convert(Me.Explosive.SourceExplosive.LoadedDensity, Density.unit.GramsPerCC, Density.unit.KgPerCubicMeter)
        _energy = _volume * Me.Explosive.SourceExplosive.CalculateBulkInternalEnergy(Me.Explosive.DetonationVelocity)
        ' This is the lateral area of a cylinder: π times diameter in metres times length. The end
        ' faces are not included.
        _surfaceArea = System.Math.PI * ZaltaLor.Common.Math.Units.Length.Convert(Me.Explosive.LoadedDiameter, ZaltaLor.Common.Math.Units.Length.Unit.Millimeters, ZaltaLor.Common.Math.Units.Length.Unit.Meters) * _length

        Dim force As Double = _surfaceArea * Pressure.Convert(Me.Explosive.DetonationPressure, Pressure.unit.gigaPascal, Pressure.unit.Pascal)
        ' If the time to free face is NaN, length falls back to 0 and force becomes 0. But 0 times
        ' NaN is still NaN, so the impulse is NaN rather than zero.
        _impulseForce = force * TimeToFreeFace
    End Sub

    Private Shared Function CalculateTimeToFreeFace(pWaveVelocity As Double, burden As Double) As Double
        ' A zero or negative velocity or burden yields NaN instead of a division error. For
        ' example, a burden of 3 and a P-wave velocity of 5000 give 0.0006.
        Return If(pWaveVelocity > 0 AndAlso burden > 0, burden / pWaveVelocity, Double.NaN)
    End Function

    Private Shared Function CalculateLength(timeToFreeFace As Double, velocityOfDetonation As Double) As Double
        ' The result equals burden times the detonation-to-P-wave velocity ratio. For example,
        ' 0.0006 times 5000 gives 3. A NaN, zero or negative input returns 0 instead.
        Return If(Not Double.IsNaN(timeToFreeFace) AndAlso timeToFreeFace > 0 AndAlso velocityOfDetonation > 0, timeToFreeFace * velocityOfDetonation, 0)
    End Function
End Class
End Namespace
