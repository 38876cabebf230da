' Builds the scaled-distance reflection line for one blast hole from a pattern, a loaded explosive
' and a rock, and can turn that line into a hyperbolic break model. The constructor stores the
' inputs and then calls UpdateReflectionLine. That method gets a cached unit charge through
' ConstructUnitCharge and divides lengths by the square root of either its weight or its energy,
' chosen by IsWeightScaled, before the rock strengths are placed on the line.
' ConstructHyperbolicBreakModel needs both the unit charge and the line to exist first.
' StressToVelocity and VelocityToStress convert through the rock impedance.
Imports ZaltaLor.Common.Math.NumericalMethods
Imports ZaltaLor.Common.Math.Fit
Imports ZaltaLor.Common.Math.SystemOfEquations
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Common.Math
Imports System.ComponentModel


Namespace Common.Core.Break

    ''' <summary>
    ''' This class is used to give the break model objects that
    ''' are needed for simulating the effect of a single hole.
    ''' <para></para>
    ''' The attenuation slope and the intersect with the free face or borehole
    ''' wall are used to predict PPV values outside of the point charge zone.
    ''' </summary>
    <LicenseProvider(GetType(LicenseCustomProvider))>
    Public Class AttenuationReflectionModel2

        ''' <summary>
        ''' Validate throws when no valid license is granted, so the type cannot be initialized and
        ''' every later use fails.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(AttenuationReflectionModel2))
        End Sub

#Region "Properties"

        Public Property CurrentPattern As BasicPattern

        Public Property CurrentExplosive As LoadedExplosive

        Public Property CurrentRock As Rock

        Public Property AttenuationSlope As Double

        Public Property ReflectionLine As AttenuationReflectionLine

        ''' <summary>
        ''' Cached by ConstructUnitCharge; once set, it is not rebuilt when the pattern, rock or
        ''' explosive properties change later.
        ''' </summary>
        Public Property UnitCharge As UnitCharge

        Public Property HyperbolicBreak As HyperbolicBreakModel

        Public Property IsWeightScaled As Boolean

        Public Property IsImpedenceMismatchDisplayed As Boolean

#End Region

        Public Sub New(pattern As BasicPattern, explosive As LoadedExplosive, rock As Rock, isWeightScaled As Boolean, attenuationSlope As Double)
            Me.CurrentPattern = pattern
            Me.CurrentExplosive = explosive
            Me.CurrentRock = rock
            Me.IsWeightScaled = isWeightScaled
            Me.AttenuationSlope = attenuationSlope
            ' Every property must be assigned before this call, because UpdateReflectionLine reads
            ' them all.
            UpdateReflectionLine()
        End Sub

        Private Sub UpdateReflectionLine()

            ' A fresh line is created on each update, so values from earlier inputs never carry
            ' over when a step below is skipped.
            Me.ReflectionLine = New AttenuationReflectionLine()
            Dim model As UnitCharge = Me.ConstructUnitCharge()
            Dim isUnitChargeValidX As Boolean = (model IsNot Nothing)

            If isUnitChargeValidX Then
                With Me.ReflectionLine

                    ' Both scalings are stored whatever IsWeightScaled is; only the DefaultCurve
                    ' values depend on that choice.
                    .SDReflectionPointWeight = model.Pattern.Burden / System.Math.Sqrt(Me.UnitCharge.Weight)
                    .SDReflectionPointEnergy = model.Pattern.Burden / System.Math.Sqrt(Me.UnitCharge.Energy)

                    With .DefaultCurve

                        .FreeFace = model.Pattern.Burden / System.Math.Sqrt(GetValue())

                        ' The hole diameter in millimetres is halved and converted to metres; for
                        ' example, 200 mm gives 0.1 m, and with a scaling value of 100 the scaled
                        ' wall distance is 0.1 / 10 = 0.01.
                        .SDBoreholeWall = Length.Convert(model.Pattern.HoleDiameter / 2, Length.Unit.Millimeters, Length.Unit.Meters) / System.Math.Sqrt(GetValue())

                    End With
                End With
            End If

            ' Set even when no unit charge could be built, since it needs only the explosive.
            If Me.CurrentExplosive IsNot Nothing Then
                Me.ReflectionLine.DefaultCurve.BoreholeWallIntercept = Me.CurrentExplosive.DetonationPressure
            End If
            If CurrentRock IsNot Nothing Then
                ' The slope must be on the curve before SetIntersects places the rock strengths
                ' against it.
                Me.ReflectionLine.DefaultCurve.BValue = Me.AttenuationSlope
                SetIntersects()
            End If
        End Sub

        ''' <summary>
        ''' Sets the four strength intersects of the rock on the reflection line as it stands.
        ''' </summary>
        Friend Sub SetIntersects()
            ' Needs ReflectionLine and CurrentRock to be set, so it must run after the line is
            ' built and only when a rock exists.
            Me.ReflectionLine.SetIntersect(CurrentRock.StaticTensileStrength, Constants.CPA_StaticTensileStrength)
            Me.ReflectionLine.SetIntersect(CurrentRock.StaticCompressiveStrength, Constants.CPA_StaticCompressiveStrength)
            Me.ReflectionLine.SetIntersect(CurrentRock.DynamicTensileStrength, Constants.CPA_DynamicTensileStrength)
            Me.ReflectionLine.SetIntersect(CurrentRock.DynamicCompressiveStrength, Constants.CPA_DynamicCompressiveStrength)
        End Sub

        ''' <summary>
        ''' This value is either the Weight or the Energy per hole.
        ''' </summary>
        Private Function GetValue() As Double
            Dim unitChargeModel As UnitCharge = Me.ConstructUnitCharge()
            ' NaN when the inputs cannot form a unit charge, so any distance divided by its root
            ' is NaN as well.
            Dim valueIsNaN As Boolean = (unitChargeModel Is Nothing)
            If valueIsNaN Then
                GetValue = Double.NaN
            ElseIf Me.IsWeightScaled Then
                GetValue = unitChargeModel.Weight
            Else
                GetValue = unitChargeModel.Energy
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing unless all three inputs exist and burden, P-wave velocity and detonation
        ''' velocity are not negative; zero values pass.
        ''' </summary>
        Public Function ConstructUnitCharge() As UnitCharge
            If Me.CurrentPattern IsNot Nothing _
            AndAlso Me.CurrentRock IsNot Nothing _
            AndAlso Me.CurrentExplosive IsNot Nothing _
            AndAlso Not Me.CurrentPattern.Burden < 0 _
            AndAlso Not Me.CurrentRock.PWaveVelocity < 0 _
            AndAlso Not Me.CurrentExplosive.DetonationVelocity < 0 Then

                ' Only the first valid call builds the unit charge. Later calls return that same
                ' object even if the inputs changed, while invalid inputs yield Nothing without
                ' clearing the cache.
                If Me.UnitCharge Is Nothing Then
                    Me.UnitCharge = New UnitCharge(Me.CurrentPattern, Me.CurrentRock, Me.CurrentExplosive)
                End If
                ConstructUnitCharge = Me.UnitCharge
            Else
                ConstructUnitCharge = Nothing
            End If

        End Function

        ''' <summary>
        ''' Also yields Nothing when DTSIntersectFromFreeFace is not positive; NaN fails the &gt; 0
        ''' test. In that case HyperbolicBreak is overwritten with Nothing.
        ''' </summary>
        Public Function ConstructHyperbolicBreakModel() As HyperbolicBreakModel
            If Me.UnitCharge Is Nothing OrElse Me.ReflectionLine Is Nothing Then
                ConstructHyperbolicBreakModel = Nothing
            Else
                'DTSIntersectFromFreeFace returns NaN for below free face.
                Me.HyperbolicBreak = If(Me.ReflectionLine IsNot Nothing AndAlso Me.ReflectionLine.DTSIntersectFromFreeFace > 0, _
                                        New HyperbolicBreakModel(Me.UnitCharge, Me.ReflectionLine.DTSIntersectFromFreeFace, Me.IsWeightScaled), _
                                        Nothing)
                ConstructHyperbolicBreakModel = Me.HyperbolicBreak
            End If
        End Function

        Public Function StressToVelocity(stress As Double) As Double
            If Me.CurrentRock Is Nothing Then
                StressToVelocity = Double.NaN
            Else
                ' Density in g/cc is converted to kg/m³ for the impedance of density times P-wave
                ' velocity; for example, 2.7 g/cc becomes 2700, times 5000 gives 13.5e6, so a
                ' stress of 13.5e6 maps to 1.
                Dim rockDensity As Double = Density.Convert(Me.CurrentRock.Density, Density.unit.GramsPerCC, Density.unit.KgPerCubicMeter)
                StressToVelocity = stress / (rockDensity * Me.CurrentRock.PWaveVelocity)
            End If
        End Function

        ''' <summary>
        ''' Inverse of StressToVelocity over the same impedance, and likewise NaN without a rock.
        ''' </summary>
        Public Function VelocityToStress(ppv As Double) As Double
            If Me.CurrentRock Is Nothing Then
                VelocityToStress = Double.NaN
            Else
                Dim rockDensity As Double = Density.Convert(Me.CurrentRock.Density, Density.unit.GramsPerCC, Density.unit.KgPerCubicMeter)
                VelocityToStress = ppv * rockDensity * Me.CurrentRock.PWaveVelocity
            End If
        End Function

    End Class

End Namespace
