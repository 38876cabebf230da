' Turns a radial break distance and a spacing-to-burden ratio into the burden and spacing of a
' rectangle with the same area as the break circle, so burden times spacing equals pi times the
' radius squared. The constructor derives burden first and spacing from it. It then passes both to
' OverlapCalculatorModel and keeps that model's burden and spacing overlaps.
' CalculateRadiusFromBurdenSpacing runs the area relation backwards.
Namespace Common.Core.Break
Public Class EquivalentBurdenAndSpacing

    Public ReadOnly Property Staggered As Boolean

    Public ReadOnly Property RadialBreak As Double

    Public ReadOnly Property SpacingToBurdenRatio As Double

    Public ReadOnly Property EquivalentBurden As Double

    Public ReadOnly Property EquivalentSpacing As Double

    Public ReadOnly Property EquivalentBurdenOverlap As Double

    Public ReadOnly Property EquivalentSpacingOverlap As Double

    ''' <summary>
    ''' The rectangle of the given spacing-to-burden ratio whose area is that of the circle of the radial break,
    ''' and the overlaps of the break circles of holes set on it.
    ''' </summary>
    Public Sub New(radial_break As Double, sb_ratio As Double)
        _RadialBreak = radial_break
        _SpacingToBurdenRatio = sb_ratio
        _EquivalentBurden = CalculateEquivalentBurden(radial_break, sb_ratio)
        _EquivalentSpacing = CalculateEquivalentSpacing(_EquivalentBurden, sb_ratio)
        Dim overlap As New OverlapCalculatorModel(Staggered, radial_break, _EquivalentSpacing, _EquivalentBurden)
        _EquivalentBurdenOverlap = overlap.BurdenOverlap
        _EquivalentSpacingOverlap = overlap.SpacingOverlap
    End Sub

    Public Shared Function CalculateEquivalentBurden(radial_distance As Double, sb_ratio As Double) As Double

        ' Radius 1 and ratio 1 give a burden of sqrt(pi), about 1.772, and then an equal spacing.
        Return System.Math.Sqrt(System.Math.PI * System.Math.Pow(radial_distance, 2) / sb_ratio)

    End Function

    Public Shared Function CalculateEquivalentSpacing(equivalent_burden As Double, sb_ratio As Double) As Double

        Return sb_ratio * equivalent_burden

    End Function

    Public Shared Function CalculateRadiusFromBurdenSpacing(burden As Double, spacing As Double) As Double

        Dim sb_ratio = spacing / burden

        ' Ratio times burden squared equals spacing times burden. So burden 2 and spacing 2.5 give
        ' sqrt(5 / pi), about 1.262.
        Return System.Math.Sqrt(sb_ratio * System.Math.Pow(burden, 2) / System.Math.PI)

    End Function

End Class
End Namespace
