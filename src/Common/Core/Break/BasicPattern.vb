' Holds a blast-hole pattern as spacing, burden, hole diameter and a spacing-to-burden ratio that
' the constructor always derives as spacing divided by burden rather than taking as input. The
' shared helpers convert between the three quantities. The two factory methods use them to fill in
' the missing side, then call the two-argument constructor, so patterns they build have a hole
' diameter of zero. Equality needs the same runtime type and compares burden, spacing and hole
' diameter within 0.00001.
Imports ZaltaLor.Extensions

Namespace Common.Core.Break
Partial Public Class BasicPattern

#Region "Fields"

    Protected _spacing As Double

    Protected _burden As Double

    Protected _spacing_to_burden_ratio As Double

    Protected _hole_diameter As Double

#End Region

    Public Sub New(holeDiameter As Double, spacing As Double, burden As Double)
        _hole_diameter = holeDiameter
        _spacing = spacing
        _burden = burden
        ' The ratio is computed last from the arguments: spacing 4 and burden 3.2 give 1.25. A
        ' zero burden gives an infinite or NaN ratio rather than an error.
        _spacing_to_burden_ratio = CalculateSBRatio(spacing, burden)
    End Sub

    Public Sub New(spacing As Double, burden As Double)
        ' Patterns built without a hole diameter store it as 0.
        Me.New(0, spacing, burden)
    End Sub

    Public ReadOnly Property Spacing As Double
        Get
            Return _spacing
        End Get
    End Property

    Public ReadOnly Property Burden As Double
        Get
            Return _burden
        End Get
    End Property

    Public ReadOnly Property SpacingToBurdenRatio As Double
        Get
            Return _spacing_to_burden_ratio
        End Get
    End Property

    Public ReadOnly Property HoleDiameter As Double
        Get
            Return _hole_diameter
        End Get
    End Property

#Region "Static factory methods"

    Public Shared Function FromBurdenAndSBRatio(burden As Double, sb_ratio As Double) As BasicPattern

        ' Burden 3 with ratio 1.2 gives spacing 3.6, and the constructor then recomputes the ratio
        ' from those two values.
        Return New BasicPattern(SpacingFromSBRatio(burden, sb_ratio), burden)

    End Function


    Public Shared Function FromSpacingAndSBRatio(spacing As Double, sb_ratio As Double) As BasicPattern

        Return New BasicPattern(spacing, BurdenFromSBRatio(spacing, sb_ratio))

    End Function


    Public Shared Function SpacingFromSBRatio(burden As Double, sb_ratio As Double) As Double

        Return sb_ratio * burden

    End Function


    Public Shared Function BurdenFromSBRatio(spacing As Double, sb_ratio As Double) As Double

        ' Spacing 4 with ratio 1.25 gives burden 3.2. A zero ratio yields an infinite burden.
        Return spacing / sb_ratio

    End Function


    Public Shared Function CalculateSBRatio(spacing As Double, burden As Double) As Double

        Return spacing / burden

    End Function

#End Region

    Public Overrides Function Equals(obj As Object) As Boolean

        If Me Is obj Then
            Return True
        End If

        ' Because of the exact type check, a subclass instance never equals a base instance, even
        ' when the values match.
        If obj Is Nothing OrElse Not obj.GetType() Is Me.GetType() Then
            Return False
        End If

        If Not Me.Burden.EffectivelyEquals(CType(obj, BasicPattern).Burden, 0.00001) Then
            Return False
        End If

        If Not Me.Spacing.EffectivelyEquals(CType(obj, BasicPattern).Spacing, 0.00001) Then
            Return False
        End If

        If Not Me.HoleDiameter.EffectivelyEquals(CType(obj, BasicPattern).HoleDiameter, 0.00001) Then
            Return False
        End If

        Return True

    End Function

    Public Function Clone() As BasicPattern
        Return New BasicPattern(Me.HoleDiameter, Spacing, Burden)
    End Function

    Public Overrides Function GetHashCode() As Integer


        Return iRing.Utilities.HashCodes.CreateHashCode()

    End Function

End Class


End Namespace
