' Validates raw pattern inputs before building a BasicPattern. It returns Nothing instead of a
' pattern whenever any supplied value fails the isNanOrLessThanOrEqualToZero check, so callers
' must test the result for Nothing. The ratio-based methods derive the missing side through
' BasicPattern's static factories, then rebuild the pattern so the hole diameter is kept.
Imports ZaltaLor.Extensions

Namespace Common.Core.Break
Public Class BasicPatternFactory

#Region "Public methods"

    Public Shared Function CreateBasicPattern(holeDiameter As Double, spacing As Double, burden As Double) As BasicPattern

        If spacing.isNanOrLessThanOrEqualToZero OrElse burden.isNanOrLessThanOrEqualToZero Then
            Return Nothing
        End If

        If holeDiameter.isNanOrLessThanOrEqualToZero Then
            Return Nothing
        End If

        Return New BasicPattern(holeDiameter, spacing, burden)

    End Function

    Public Shared Function CreateBasicPattern(spacing As Double, burden As Double) As BasicPattern


        If spacing.isNanOrLessThanOrEqualToZero Then
            Return Nothing
        End If

        If burden.isNanOrLessThanOrEqualToZero Then
            Return Nothing
        End If

        ' This overload takes no hole diameter, so the result has a hole diameter of 0.
        Return New BasicPattern(spacing, burden)

    End Function

    Public Shared Function CreatePatternFromSpacingAndRatio(holeDiameter As Double, spacing As Double, sbratio As Double) As BasicPattern

        If holeDiameter.isNanOrLessThanOrEqualToZero Then
            Return Nothing
        End If

        If spacing.isNanOrLessThanOrEqualToZero OrElse sbratio.isNanOrLessThanOrEqualToZero Then
            Return Nothing
        End If

        Dim initial_pattern As BasicPattern = BasicPattern.FromSpacingAndSBRatio(spacing, sbratio)
        ' The intermediate pattern only supplies the derived burden. Rebuilding recomputes the
        ' stored ratio as spacing over that burden, which matches sbratio up to floating-point
        ' rounding.
        Return New BasicPattern(holeDiameter, spacing, initial_pattern.Burden)

    End Function

    Public Shared Function CreatePatternFromBurdenAndRatio(holeDiameter As Double, burden As Double, sbratio As Double) As BasicPattern

        If holeDiameter.isNanOrLessThanOrEqualToZero Then
            Return Nothing
        End If

        If burden.isNanOrLessThanOrEqualToZero OrElse sbratio.isNanOrLessThanOrEqualToZero Then
            Return Nothing
        End If

        Dim initial_pattern As BasicPattern = BasicPattern.FromBurdenAndSBRatio(burden, sbratio)

        Return New BasicPattern(holeDiameter, initial_pattern.Spacing, burden)


    End Function


#End Region

End Class
End Namespace
