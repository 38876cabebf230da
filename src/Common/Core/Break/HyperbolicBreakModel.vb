Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Units

Namespace Common.Core.Break


    ''' <summary>
    ''' This class can be used to calculate how much a single hole will shatter
    ''' the material in between it and the free face.
    ''' </summary>
    <LicenseProvider(GetType(LicenseCustomProvider))>
    Public Class HyperbolicBreakModel

        ''' <summary>
        ''' This version of the constructor is used
        ''' when we already know the reflection distance.
        ''' The reflection distance is either
        ''' calculated by the AttenuationReflectionModel2 or
        ''' it can be calculated using the DTS values.
        ''' </summary>
        ''' <param name="unitCharge"></param>
        ''' <param name="reflectionDistance"></param>
        ''' <param name="weightScaled"></param>
        Friend Sub New(unitCharge As UnitCharge, reflectionDistance As Double, weightScaled As Boolean)
            ' These fields are stored before CalculateBreakVolumeAndHalfBreak runs because it
            ' reads them. It replaces the reflection distance passed in only when a unit charge
            ' with rock, explosive and pattern is present.
            Me._distanceDTSToFreeFace = reflectionDistance
            Me._reflectionDistance = reflectionDistance
            Me._unitChargeModel = unitCharge
            Me._weightScaled = weightScaled
            CalculateBreakVolumeAndHalfBreak()
        End Sub

        ''' <summary>
        ''' Runs once, before the type is first used. If LicenseManager.Validate throws, type
        ''' initialisation fails, and every later use of the class throws
        ''' TypeInitializationException.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(HyperbolicBreakModel))
        End Sub

        Private _weightScaled As Boolean
        Private _reflectionDistance As Double
        Private _distanceDTSToFreeFace As Double
        Private _unitChargeModel As UnitCharge

        Private _aValue As Double
        Private _bValue As Double
        Private _breakArea As Double
        Private _breakVolume As Double
        Private _breakMass As Double
        Private _tonnage As Double

        Private _patternBurden As Double

        Private _powderFactorVolume As Double
        Private _powderFactorMass As Double
        Private _energyFactorVolume As Double
        Private _energyFactorWeight As Double

        Private _breakoutAngle As Double

        Public ReadOnly Property ReflectionDistance() As Double
            Get
                Return Me._reflectionDistance
            End Get
        End Property
        Public ReadOnly Property DistanceDTSToFreeFace() As Double
            Get
                Return Me._distanceDTSToFreeFace
            End Get
        End Property
        Public ReadOnly Property UnitChargeModel() As UnitCharge
            Get
                Return Me._unitChargeModel
            End Get
        End Property
        Public ReadOnly Property AValue() As Double
            Get
                Return Me._aValue
            End Get
        End Property
        Public ReadOnly Property BValue() As Double
            Get
                Return Me._bValue
            End Get
        End Property
        Public ReadOnly Property BreakArea() As Double
            Get
                Return Me._breakArea
            End Get
        End Property
        Public ReadOnly Property BreakVolume() As Double
            Get
                Return Me._breakVolume
            End Get
        End Property
        Public ReadOnly Property BreakMass() As Double
            Get
                Return Me._breakMass
            End Get
        End Property
        Public ReadOnly Property Tonnage() As Double
            Get
                Return Me._tonnage
            End Get
        End Property
        Public ReadOnly Property PatternBurden() As Double
            Get
                Return Me._patternBurden
            End Get
        End Property
        Public ReadOnly Property PowderFactorVolume() As Double
            Get
                Return Me._powderFactorVolume
            End Get
        End Property
        Public ReadOnly Property PowderFactorMass() As Double
            Get
                Return Me._powderFactorMass
            End Get
        End Property
        Public ReadOnly Property EnergyFactorVolume() As Double
            Get
                Return Me._energyFactorVolume
            End Get
        End Property
        Public ReadOnly Property EnergyFactorWeight() As Double
            Get
                Return Me._energyFactorWeight
            End Get
        End Property
        Public ReadOnly Property BreakoutAngle() As Double
            Get
                Return Me._breakoutAngle
            End Get
        End Property

        Private Sub CalculateBreakVolumeAndHalfBreak()
            ' Results are computed only when the unit charge and its rock, explosive and pattern
            ' all exist. Otherwise every result keeps its previous value, which is zero for a new
            ' instance.
            If Me._unitChargeModel IsNot Nothing _
            AndAlso Me._unitChargeModel.Rock IsNot Nothing _
            AndAlso Me._unitChargeModel.Explosive IsNot Nothing _
            AndAlso Me._unitChargeModel.Pattern IsNot Nothing Then

                ' Scaled distance times the square root of charge weight or energy gives a real
                ' distance. For example, 0.5 * Sqrt(16) = 2.
                Me._reflectionDistance = Me._distanceDTSToFreeFace * System.Math.Sqrt(If(Me._weightScaled, Me._unitChargeModel.Weight, Me._unitChargeModel.Energy))

                Me._patternBurden = Me._unitChargeModel.Pattern.Burden

                ' A is the distance from the hole to the hyperbola vertex, so the reflection
                ' distance R equals burden - A.
                Me._aValue = Me._patternBurden - Me._reflectionDistance

                Dim numerator1X As Double = Me._patternBurden - Me._aValue
                Dim denominator1X As Double = System.Math.Pow(Me._patternBurden, 2) / System.Math.Pow(Me._aValue, 2) - 1
                ' B makes the hyperbola pass through (C, ±R). With burden 4 and R 2: A = 2,
                ' denominator 16/4 - 1 = 3, B = Sqrt(4/3) ≈ 1.155. When A equals the burden this
                ' is 0/0 = NaN, which fails the guard below and zeroes the area.
                Me._bValue = System.Math.Sqrt(System.Math.Pow(numerator1X, 2) / denominator1X)

                'If the parameters are invalid then we have no breakage,
                'so the break area gets zeroed.
                If Me.AValue > 0 AndAlso Me.BValue > 0 AndAlso Me.PatternBurden > 0 Then
                    ' Substituting B gives a half height equal to R for any valid input. The
                    ' example above returns 2.
                    Dim halfBreakY As Double = GetHyperbolicMidBreakY(Me.AValue, Me.BValue, Me.PatternBurden)
                    Me._breakArea = GetHyperbolicBreakArea(Me.AValue, Me.BValue, Me.PatternBurden, halfBreakY)
                Else
                    Me._breakArea = 0
                End If

                'Now, using the break area, calculate the break volume.
                Me._breakVolume = Me._breakArea * Me._unitChargeModel.Length
                ' Rock density is held in g/cc. Converting it to kg/m³ makes the break mass
                ' kilograms per cubic metre of break volume.
                Me._breakMass = Me._breakVolume * Density.Convert(Me._unitChargeModel.Rock.Density, Density.unit.GramsPerCC, Density.unit.KgPerCubicMeter)

                Me._tonnage = Weight.Convert(Me._breakMass, Weight.unit.kilogram, Weight.unit.tonne)

                ' A zero break area makes tonnage and volume zero. These four factors then become
                ' Infinity, or NaN when weight or energy is also zero; Double division does not
                ' throw.
                Me._powderFactorMass = Me._unitChargeModel.Weight / Me._tonnage

                Me._powderFactorVolume = Me._unitChargeModel.Weight / Me._breakVolume
                Me._energyFactorVolume = Me._unitChargeModel.Energy / Me._breakVolume
                Me._energyFactorWeight = Me._unitChargeModel.Energy / Me._tonnage
                ' Equal to 2 * Atan(R / burden). For R 2 and burden 4 this is 2 * 26.57 = 53.13
                ' degrees.
                Me._breakoutAngle = 2 * AngleConvention.Convert(System.Math.Atan((Me._patternBurden - Me._aValue) / Me._patternBurden), _
                                                                AngleConvention.Unit.Radian, AngleConvention.Unit.Degree)
            End If
        End Sub

        ''' <summary>
        ''' Half height of the hyperbolic break, i.e. the y value of the
        ''' hyperbola x*x/(A*A) - y*y/(B*B) = 1 at x = C.
        ''' </summary>
        ''' <param name="A">aValue</param>
        ''' <param name="B">bValue</param>
        ''' <param name="C">Pattern Burden</param>
        ''' <returns>The absolute y value of the hyperbola at x = C.</returns>
        Private Shared Function GetHyperbolicMidBreakY(A As Double, B As Double, C As Double) As Double
            Dim hyperbolicHalfBreakY As Double = B / A * System.Math.Sqrt(System.Math.Pow(C, 2) - System.Math.Pow(A, 2))
            Return System.Math.Abs(hyperbolicHalfBreakY)
        End Function

        ''' <summary>
        ''' Integral of the hyperbolic break up to the height D.
        ''' A = aValue, B = bValue, C = Pattern Burden, D = height.
        ''' Area = D * C - A/2 * (B * ln(D/B + Sqrt(D*D/(B*B) + 1)) + D * Sqrt(D*D/(B*B) + 1))
        ''' </summary>
        Private Shared Function GetHyperbolicBreakIntegral(A As Double, B As Double, C As Double, D As Double) As Double
            Dim hyperbolicBreakArea As Double
            Dim hyperbolicBreakX As Double
            Dim hyperbolicHalfBreakY As Double

            hyperbolicBreakX = D / B
            ' Log(x + Sqrt(x*x + 1)) is the inverse hyperbolic sine of D/B, written out for .NET
            ' Framework.
            hyperbolicHalfBreakY = System.Math.Log(hyperbolicBreakX + System.Math.Sqrt(hyperbolicBreakX * hyperbolicBreakX + 1))

            hyperbolicBreakArea = D * C - A / 2 * (B * hyperbolicHalfBreakY + D * System.Math.Sqrt(System.Math.Pow(D, 2) / System.Math.Pow(B, 2) + 1))

            Return hyperbolicBreakArea
        End Function


        ''' <summary>
        ''' Area between the hyperbola and the line x = C, from y = -D to y = D.
        ''' </summary>
        Private Shared Function GetHyperbolicBreakArea(A As Double, B As Double, C As Double, D As Double) As Double
            Dim hyperbolicBreakArea As Double, hyperbolicBreakArea1 As Double, hyperbolicBreakArea2 As Double

            ' carry out the upper integral
            hyperbolicBreakArea1 = GetHyperbolicBreakIntegral(A, B, C, D)

            ' carry out the lower integral
            hyperbolicBreakArea2 = GetHyperbolicBreakIntegral(A, B, C, -D)

            ' carry out the subtraction
            hyperbolicBreakArea = hyperbolicBreakArea1 - hyperbolicBreakArea2

            ' The integral is odd in D, so the result is twice the upper integral. For A 2, B
            ' 1.155, C 4, D 2: 2 * (8 - 5.52) ≈ 4.96.
            Return hyperbolicBreakArea
        End Function

    End Class

End Namespace
