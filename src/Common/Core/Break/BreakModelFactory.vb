' Checks inputs and returns a BreakModel2, or Nothing whenever a check fails, so callers test the
' result instead of catching exceptions. The first overload takes a complete pattern; the other
' two build a BasicPattern from a hole diameter alone, or from a diameter and a spacing-to-burden
' ratio. Every overload rejects a hole diameter smaller than the explosive's critical diameter.
Imports iRing.Common.Repositories
Imports ZaltaLor.Extensions

Namespace Common.Core.Break
''' <summary>
''' Creates a valid break model or returns Nothing if it is not a valid break model
''' </summary>
''' <remarks></remarks>
<System.ComponentModel.LicenseProvider(GetType(j.gg))>
Public Class BreakModelFactory

    Public Shared Function ConstructBreakModel(ByVal current_pattern As BasicPattern, ByVal current_rock As Rock, ByVal current_explosive As LoadedExplosive) As BreakModel2

        If current_pattern Is Nothing Then Return Nothing

        If current_explosive Is Nothing Then Return Nothing
        If current_rock Is Nothing Then Return Nothing

        ' Equal diameters pass; only a hole strictly narrower than the critical diameter fails.
        If current_pattern.HoleDiameter < current_explosive.SourceExplosive.CriticalDiameter Then Return Nothing

        If current_rock.StaticTensileStrength.isNanOrLessThanOrEqualToZero Then Return Nothing

        ' A ratio of 0.8 is refused here, while 1.0 passes.
        If (current_pattern.SpacingToBurdenRatio < 1.0R) Then Return Nothing

        Return New BreakModel2(current_pattern, current_explosive, current_rock)

    End Function

    Public Shared Function ConstructBreakModel(ByVal hole_diameter As Double, ByVal current_rock As Rock, ByVal current_explosive As LoadedExplosive) As BreakModel2
        ' This test also catches NaN, which would otherwise get past the critical-diameter
        ' comparison below, because any comparison with NaN is False.
        Dim holeDiameterIsValid As Boolean = hole_diameter.isNanOrLessThanOrEqualToZero
        If holeDiameterIsValid Then Return Nothing

        If current_explosive Is Nothing Then Return Nothing
        If current_rock Is Nothing Then Return Nothing

        If hole_diameter < current_explosive.SourceExplosive.CriticalDiameter Then Return Nothing

        ' Only the hole diameter comes from the caller; the other two pattern arguments are fixed
        ' at 0.
        Return New BreakModel2(New BasicPattern(hole_diameter, 0, 0), current_explosive, current_rock)

    End Function

    Public Shared Function ConstructBreakModel(ByVal hole_diameter As Double, ByVal sbratio As Double, ByVal current_rock As Rock, ByVal current_explosive As LoadedExplosive) As BreakModel2
        Dim holeDiameterIsValid As Boolean = hole_diameter.isNanOrLessThanOrEqualToZero
        If holeDiameterIsValid Then Return Nothing

        ' NaN has to be caught here because the later sbratio < 1.0 test is False for NaN. Zero
        ' and negative ratios are also rejected before that test.
        Dim sbratio_is_valid As Boolean = sbratio.isNanOrLessThanOrEqualToZero
        If sbratio_is_valid Then Return Nothing

        If sbratio < 1.0R Then Return Nothing

        If current_explosive Is Nothing Then Return Nothing
        If current_rock Is Nothing Then Return Nothing

        If hole_diameter < current_explosive.SourceExplosive.CriticalDiameter Then Return Nothing

        Return New BreakModel2(New BasicPattern(hole_diameter, sbratio, 1), current_explosive, current_rock)
    End Function

    ''' <summary>
    ''' Validates once before first use of the type, so this gates all three overloads.
    ''' </summary>
    Shared Sub New()
        System.ComponentModel.LicenseManager.Validate(GetType(BreakModelFactory))
    End Sub

End Class
End Namespace
