Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Math.Geometry.Clipper1


Namespace Common.Math.Geometry
    ''' <summary>
    ''' Provides extension methods for common geometric types.
    ''' </summary>
    Public Module PolygonFExtensions
        ''' <summary>
        ''' Checks whether the specified point is contained in the current ('outer') polygon.
        ''' </summary>
        ''' <param name="outer">The current polygon.</param>
        ''' <param name="point">Test point.</param>
        ''' <param name="includeBoundary">Flag indicating whether <paramref name="point"/> lying on a segment of <paramref name="outer"/> (within epsilon precision) shall be considered contained.</param>
        ''' <returns><c>true</c> if <paramref name="point"/> is contained by <paramref name="outer"/>; otherwise <c>false</c>.</returns>
        <Extension()>
        Public Function Contains([outer] As PolygonF, point As PointF, Optional includeBoundary As Boolean = False) As Boolean
            ' Whether a point on an edge counts as inside is decided entirely by Clipper1.Contains
            ' through includeBoundary.
            Return BooleanGeometry.Contains([outer], point, includeBoundary)
        End Function


        ''' <summary>
        ''' Checks whether the specified polygon is contained in the current ('outer') polygon.
        ''' </summary>
        ''' <param name="outer">The current (outer) polygon.</param>
        ''' <param name="inner">Test ('inner') polygon.</param>
        ''' <param name="includeBoundary">Flag indicating whether <paramref name="inner"/> lying on the boundary (segments) of <paramref name="outer"/> (within epsilon precision) shall be considered contained.</param>
        ''' <returns><c>true</c> if <paramref name="inner"/> is contained by <paramref name="outer"/>; otherwise <c>false</c>.</returns>
        <Extension()>
        Public Function Contains([outer] As PolygonF, inner As PolygonF, Optional includeBoundary As Boolean = False) As Boolean
            Dim result As Boolean

            ' A null polygon on either side yields False instead of throwing.
            If [outer] Is Nothing OrElse inner Is Nothing Then
                result = False
            Else
                ' A polygon with fewer than three vertices has no area, so it is never treated as
                ' containing or contained.
                If [outer].Points.Count >= 3 AndAlso inner.Points.Count >= 3 Then
                    ' Argument order matters: Difference(inner, outer) is the part of inner lying
                    ' outside outer, and an empty list means none of inner is outside. Swapping
                    ' the arguments would test the reverse containment.
                    Dim noDifference = Difference(inner, [outer]).Count = 0
                    Dim hasDifference = Not noDifference

                    ' With an empty difference, includeBoundary alone accepts the result.
                    ' Otherwise every outer segment is tested against every inner segment (n*m
                    ' pairs), and any intersection rejects inner.
                    If hasDifference Then
                        result = False
                    ElseIf noDifference AndAlso includeBoundary Then
                        result = True
                    Else
                        ' Since all vertices of 'other' are contained on the boundary or inside of 
                        ' Polygon (Difference is empty), 'other' is Contained if no line segments intersect
                        result = (From outerSegment In [outer].Segments,
                                       innerSegment In inner.Segments
                                  Where LineSegmentF.Intersection(outerSegment, innerSegment)).Any() = False
                    End If
                Else
                    result = False
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Computes the intersections between polygons <paramref name="polygon"/> and <paramref name="other"/>.
        ''' </summary>
        ''' <returns>A list containing the intersecting polygons.</returns>
        <Extension()>
        Public Function Intersect(polygon As PolygonF, other As PolygonF) As List(Of PolygonF)
            Return BooleanGeometry.Intersection(polygon, other)
        End Function

        ''' <summary>
        ''' Computes the intersections between polygon <paramref name="polygon"/> and line segment <paramref name="other"/>.
        ''' </summary>
        ''' <returns>A list containing the intersecting line segments.</returns>
        <Extension()>
        Public Function Intersect(polygon As PolygonF, other As LineSegmentF) As List(Of LineSegmentF)
            Return BooleanGeometry.Intersection(polygon, other)
        End Function


        ''' <summary>
        ''' Computes the difference between polygons <paramref name="subject"/> and <paramref name="clip"/>.
        ''' </summary>
        ''' <param name="subject">Subject polygon.</param>
        ''' <param name="clip">Clipping polygon.</param>
        ''' <returns>A list containing the resulting complex polygons.</returns>
        <Extension()>
        Public Function Difference(subject As PolygonF, clip As PolygonF) As List(Of ComplexPolygonF)
            Return BooleanGeometry.Difference(subject, clip)
        End Function

        ''' <summary>
        ''' Computes the offset of the specified polygon.
        ''' </summary>
        ''' <param name="polygon">Subject polygon.</param>
        ''' <param name="distance">Offset distance.</param>
        ''' <returns>The result of the offset.</returns>
        <Extension()>
        Public Function Offset(polygon As PolygonF, distance As Double) As List(Of PolygonF)
            Return BooleanGeometry.Offset(polygon, distance)
        End Function
    End Module
End Namespace
