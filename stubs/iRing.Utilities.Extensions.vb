' Stands in for the maker's iRing.Utilities.Extensions (outside code that cannot be had): range
' and point tests on doubles and PointF, as the project calls them.
Imports System.Runtime.CompilerServices

Namespace Global.iRing.Utilities.Extensions

    Public Module DoubleExtensions
        ''' <summary>
        ''' True when value lies between the two bounds (in either order), widened by tolerance.
        ''' </summary>
        <Extension()>
        Public Function InsideRange(value As Double, bound1 As Double, bound2 As Double, Optional tolerance As Double = 0) As Boolean
            Return value >= System.Math.Min(bound1, bound2) - tolerance AndAlso value <= System.Math.Max(bound1, bound2) + tolerance
        End Function
    End Module

End Namespace

Namespace Global.iRing.Utilities.Extensions.SystemGraphics

    Public Module PointFExtensions
        ''' <summary>
        ''' True when a, b and c lie on one line: the cross product of (b - a) and (c - a) is
        ''' within tolerance of zero.
        ''' </summary>
        <Extension()>
        Public Function IsColinear(a As PointF, b As PointF, c As PointF, tolerance As Double) As Boolean
            Dim cross As Double = CDbl(b.X - a.X) * CDbl(c.Y - a.Y) - CDbl(c.X - a.X) * CDbl(b.Y - a.Y)
            Return System.Math.Abs(cross) <= tolerance
        End Function

        ''' <summary>
        ''' True when both coordinates are finite numbers no larger in size than limit.
        ''' </summary>
        <Extension()>
        Public Function IsValid(p As PointF, limit As Double) As Boolean
            Return Global.ZaltaLor.Extensions.DrawingExtensions.isValid(p) AndAlso System.Math.Abs(p.X) <= limit AndAlso System.Math.Abs(p.Y) <= limit
        End Function
    End Module

End Namespace
