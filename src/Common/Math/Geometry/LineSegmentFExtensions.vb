Option Strict On

#Region "Imports"

Imports System.Drawing

#End Region

Namespace Common.Math.Geometry
    ''' <summary>
    ''' Colletion of helper functions to be used on the structure LineSegmentF
    ''' </summary>
    Public Module LineSegmentFExtensions

        ''' <summary>
        ''' Calculates polygon based on rectangular segment with given width.
        ''' </summary>
        ''' <param name="segment">Segment.</param>
        ''' <param name="radius">Half of segment width.</param>
        ''' <returns>Polygon.</returns>
        Public Function GetSegmentPolygon(ByVal segment As LineSegmentF, ByVal radius As Single) As PolygonF
            Dim p1, p2, p3, p4 As System.Drawing.PointF
            Dim o As VectorF
            ' Zero is allowed and gives a zero-width polygon.
            If radius < 0 Then Throw New ArgumentException(ResourcesZaltaLor.EXCEPTION_RANGE_OF_PARAMETER_IS_NEGATIVE)
            o = segment.Vector().Perp()
            p1 = segment.P1 + (radius * o.Norm())
            o = segment.Vector().Perp()
            p2 = segment.P1 - (radius * o.Norm())
            o = segment.Vector().Perp()
            p3 = segment.P2 - (radius * o.Norm())
            o = segment.Vector().Perp()
            p4 = segment.P2 + (radius * o.Norm())
            ' Corner order P1+, P1-, P2-, P2+ walks around the rectangle, so its edges do not
            ' cross. The width is 2*radius.
            Return New PolygonF(New PointF() {p1, p2, p3, p4}.ToList())
        End Function
    End Module

End Namespace
