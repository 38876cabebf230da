' Treats two line segments as equal when their endpoints match within a per-instance tolerance,
' whichever end is P1.
Imports System.Drawing
Imports iRing.Utilities
Imports ZaltaLor.Common.Math.Geometry

Public Class LineSegmentFPrecisionComparer : Inherits EqualityComparer(Of LineSegmentF)

    Private ReadOnly _tolerance As Double

    Public Sub New(tolerance As Double)
        _tolerance = tolerance
    End Sub

    Public Overrides Function GetHashCode(obj As ZaltaLor.Common.Math.Geometry.LineSegmentF) As Integer
        Return HashCodes.CreateHashCode()
    End Function

    ''' <summary>
    ''' Same-order endpoints are tried first, then swapped; e.g. (0,0)-(1,1) equals (1.05,1)-(0,0)
    ''' at tolerance 0.1.
    ''' </summary>
    Public Overrides Function Equals(x As ZaltaLor.Common.Math.Geometry.LineSegmentF, y As ZaltaLor.Common.Math.Geometry.LineSegmentF) As Boolean
        If EqualPoints(x.P1, y.P1) Then
            If EqualPoints(x.P2, y.P2) Then Return True
        End If
        If EqualPoints(x.P1, y.P2) Then Return EqualPoints(x.P2, y.P1)
        Return False
    End Function

    ''' <summary>
    ''' X and Y are checked separately, so the tolerance bounds each axis difference, not the
    ''' distance; a difference equal to the tolerance still matches.
    ''' </summary>
    Private Function EqualPoints(a As PointF, b As PointF) As Boolean
        If a = b Then Return True
        If System.Math.Abs(a.X - b.X) > _tolerance Then Return False
        If System.Math.Abs(a.Y - b.Y) > _tolerance Then Return False
        Return True
    End Function

End Class
