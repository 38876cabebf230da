' Checks the inputs for an attenuation and reflection model and either builds an
' AttenuationReflectionModel2 or returns Nothing, so callers must test the result rather than
' catch exceptions. Both overloads reject missing pattern, explosive or rock, a NaN or zero slope,
' and non-positive hole diameter, burden or spacing. The longer overload also compares loaded
' diameter with critical diameter, and it can replace the borehole wall intercept on the
' reflection line's default curve once the model exists.
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Extensions

Namespace Common.Core.Break
<System.ComponentModel.LicenseProvider(GetType(j.gg))>
Public Class AttenuationReflectionFactory

    Public Shared Function ConstructReflectionModel(ByVal pattern As BasicPattern, ByVal rock As Rock, ByVal explosive As LoadedExplosive, ByVal isWeightScaled As Boolean, ByVal attenuation_slope As Double) As AttenuationReflectionModel2

        If pattern Is Nothing Then Return Nothing
        If explosive Is Nothing Then Return Nothing
        If rock Is Nothing Then Return Nothing
        ' A negative slope gets past this test; only NaN and exactly zero are turned away.
        If attenuation_slope.isNanOrZero Then Return Nothing
        If pattern.HoleDiameter.isNanOrLessThanOrEqualToZero OrElse
            pattern.Burden.isNanOrLessThanOrEqualToZero OrElse
            pattern.Spacing.isNanOrLessThanOrEqualToZero Then Return Nothing

        Return New AttenuationReflectionModel2(pattern, explosive, rock, isWeightScaled, attenuation_slope)

    End Function

    Public Shared Function ConstructReflectionModel(ByVal pattern As BasicPattern, ByVal rock As Rock, ByVal explosive As LoadedExplosive, ByVal isWeightScaled As Boolean, ByVal attenuation_slope As Double, ByVal useCustomStress As Boolean, ByVal customBoreholeWallStress As Double) As AttenuationReflectionModel2
        If pattern Is Nothing Then Return Nothing
        If explosive Is Nothing Then Return Nothing
        If rock Is Nothing Then Return Nothing
        ' A loaded diameter equal to the critical diameter is accepted; only one strictly smaller
        ' fails.
        If explosive.LoadedDiameter < explosive.SourceExplosive.CriticalDiameter Then Return Nothing
        If attenuation_slope.isNanOrZero Then Return Nothing
        If pattern.HoleDiameter.isNanOrLessThanOrEqualToZero OrElse
            pattern.Burden.isNanOrLessThanOrEqualToZero OrElse
            pattern.Spacing.isNanOrLessThanOrEqualToZero OrElse
            customBoreholeWallStress.isNanOrLessThanOrEqualToZero AndAlso useCustomStress Then Return Nothing

        Dim attenModel As AttenuationReflectionModel2 = New AttenuationReflectionModel2(pattern, explosive, rock, isWeightScaled, attenuation_slope)

        ' This runs after construction, so the custom intercept overwrites whatever intercept the
        ' constructor left on the default curve, and the intersects are set again from it.
        If useCustomStress Then
            attenModel.ReflectionLine.DefaultCurve.BoreholeWallIntercept = customBoreholeWallStress
            attenModel.SetIntersects()
        End If
        ' The slope is assigned on both paths, whether or not the custom intercept was applied.
        attenModel.AttenuationSlope = attenuation_slope


        Return attenModel
    End Function

    ''' <summary>
    ''' Runs once before the type is first used, so a failed license validation surfaces as an
    ''' exception on the first call to either overload.
    ''' </summary>
    Shared Sub New()
        System.ComponentModel.LicenseManager.Validate(GetType(AttenuationReflectionFactory))
    End Sub

End Class
End Namespace
