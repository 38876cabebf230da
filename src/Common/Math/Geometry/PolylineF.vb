' Keeps 2D point chains for geometry on the PointF plane: PolygonF is a closed ring, and PolylineF
' is an open chain tied to the object it represents. Both keep the list passed to them, not a
' copy, and rebuild Segments on every read, so later changes to that list show up in Segments,
' Length and every query. PolylineF measures positions as distances along the chain: Length sums
' the segment lengths, and the projection and point-lookup methods walk Segments in order while
' adding up the lengths of the segments they pass.
Namespace Common.Math.Geometry
    Public Class PolygonF
        Private _points As List(Of PointF)
        Public Sub New(points As List(Of PointF))
            _points = points
        End Sub
        Public ReadOnly Property Points() As List(Of PointF)
            Get
                Return _points
            End Get
        End Property
        Public ReadOnly Property Segments As List(Of LineSegmentF)
            Get
                Dim result As New List(Of LineSegmentF)
                ' With two points the ring is A→B and then B→A, so the same edge appears twice.
                If Points.Count < 2 Then Return result

                For i = 0 To _points.Count - 2
                    result.Add(New LineSegmentF(_points(i), _points(i + 1)))
                Next
                ' This closing edge from the last point back to the first makes the ring: points
                ' A, B, C give AB, BC and CA.
                result.Add(New LineSegmentF((_points.Last), (_points.First)))
                Return result
            End Get
        End Property

    End Class
    Public Class PolylineF
        Private _points As New List(Of PointF)
        Private _objectRepresentedByPolyline As Object = Nothing

        Public Sub New(ByVal points As List(Of PointF), ByVal objectRepresentedByPolyline As Object)
            _points = points
            _objectRepresentedByPolyline = objectRepresentedByPolyline
        End Sub
        Public ReadOnly Property Points() As List(Of PointF)
            Get
                Return _points
            End Get
        End Property
        Public ReadOnly Property Segments As List(Of LineSegmentF)
            Get
                Dim result As New List(Of LineSegmentF)
                If _points Is Nothing OrElse Points.Count < 2 Then Return result

                For i = 0 To _points.Count - 2
                    result.Add(New LineSegmentF(_points(i), _points(i + 1)))
                Next
                Return result
            End Get
        End Property
        Public ReadOnly Property AssociatedObject() As Object
            Get
                Return _objectRepresentedByPolyline
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                ' NaN rather than zero marks a chain with no segments, and the methods below test
                ' for it with IsNaN.
                If Points Is Nothing OrElse Points.Count < 2 Then
                    Return Double.NaN
                Else
                    Dim sum As Double = 0.0
                    For Each segment In Segments
                        sum += segment.Length
                    Next
                    Return sum
                End If
            End Get
        End Property
        Public ReadOnly Property ApproximateDirectionVector As VectorF
            Get
                ' Only the end points count, so bends in between are ignored, and a chain that
                ' returns to its start gives a zero vector.
                Return VectorF.FromDifferenceOf(Points.Last, Points.First)
            End Get
        End Property
        ''' <summary>
        ''' Gets the list of segments offset with one point of each
        ''' </summary>
        Public Function getBoxes(ByVal rad As Single) As List(Of PointF())
            Dim result As New List(Of PointF())
            For Each Segment In Segments
                Dim bx = Segment.getBox(rad)
                result.Add(bx)
            Next

            Return result

        End Function
        Public Function distanceTo(ByVal point As PointF) As Single
            ' A chain with no segments leaves this at positive infinity.
            Dim minDistance As Single = Single.PositiveInfinity
            For Each segment In Segments
                Dim seg_d = segment.distanceTo(point)
                minDistance = System.Math.Min(minDistance, seg_d)
            Next
            Return minDistance
        End Function
        ''' <summary>
        ''' Gets the component of a point projected onto a polyline starting from the closest line
        ''' </summary>
        Public Shared Function GetProjectionComponent(p As PolylineF, ByVal point As PointF) As Double

            ' A zero-length chain is rejected too, because a projection along it would have no
            ' direction.
            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) OrElse p.Length = 0 Then
                Return Double.NaN
            End If
            ' find the closest segment
            Dim min_distance = Double.PositiveInfinity
            Dim closest_segment As New LineSegmentF
            For Each Segment In p.Segments
                Dim segment_distance = Segment.distanceTo(point)
                ' Because the test is strict, a point equally close to two segments goes to the
                ' earlier one.
                If segment_distance < min_distance Then
                    min_distance = segment_distance
                    closest_segment = Segment
                End If
            Next
            Dim distance_to_segment As Double = 0.0

            For Each Segment In p.Segments
                ' Adds the lengths of the segments before the closest one. For lengths 3 and 4,
                ' with the second segment closest, this sums to 3, and the component along that
                ' segment's line is added to it.
                Dim equal As Boolean = Segment = closest_segment
                If equal Then Exit For
                distance_to_segment += Segment.Length
            Next
            Dim line As New LineF(closest_segment.P1, closest_segment.P2)
            Return line.ComponentOfProjected(point) + distance_to_segment


        End Function
        ''' <summary>
        ''' Gets the point that is this length away from the beginning of the line
        ''' </summary>
        Public Shared Function GetPointOnPlolyline(ByVal p As PolylineF, ByVal distanceFromOrigin As Double) As PointF
            Dim current_point As New PointF
            Dim segment_to_transform As LineSegmentF
            Dim current_segment As LineSegmentF
            Dim length_to_current_point As Double = 0.0
            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) Then
                Return New PointF(Single.NaN, Single.NaN)
            ElseIf distanceFromOrigin >= p.Length Then
                Return p.Points.Last
            ElseIf distanceFromOrigin <= 0 Then
                Return p.Points.First
            End If
            segment_to_transform = LineSegmentF.NullSegment
            For Each current_segment In p.Segments
                ' For lengths 3 and 4 and a distance of 5, the first test fails (5 < 3), so the
                ' running total becomes 3. The second test passes (5 < 7), so the point is 2 along
                ' the second segment.
                If distanceFromOrigin < length_to_current_point + current_segment.Length Then
                    segment_to_transform = current_segment
                    Exit For
                Else
                    length_to_current_point += current_segment.Length
                End If
            Next
            ' The segment stays null only if no cumulative test passed, for example through
            ' rounding just below Length; the result is then a NaN point.
            If segment_to_transform.IsNull Then Return New PointF(Single.NaN, Single.NaN)
            current_point = segment_to_transform.getPointAt(distanceFromOrigin - length_to_current_point)

            Return current_point
        End Function
        ''' <summary>
        ''' Gets the point on the polyline at a given distance. If the length is greater than the length of the polyline the point
        ''' is extrapolated along the last segment. If the length is negative the point is extrapolated along the first segment.
        ''' </summary>
        Public Function getProjectionPoint(ByVal distance As Double) As PointF
            If Points Is Nothing OrElse Points.Count < 2 OrElse Double.IsNaN(Length) OrElse Length = 0 Then
                ' Nothing for a PointF structure gives the default point (0, 0), not the NaN point
                ' that GetPointOnPlolyline returns.
                Return Nothing
            ElseIf distance >= Length Then
                Dim segment = Segments.Last
                Dim last_line As New LineF(segment.P1, segment.P2)
                ' The distance is measured from the start of the last segment: with Length 7, a
                ' last segment of 4 and a distance of 9, the point lies 9 − 7 + 4 = 6 along that
                ' line.
                Return last_line.PointAt(distance - Length + segment.Length)
            ElseIf distance <= 0 Then
                Dim segment = Segments.First
                ' A negative distance runs backwards from the first point along the first
                ' segment's line.
                Return (New LineF(segment.P1, segment.P2)).PointAt(distance)
            Else
                Return PolylineF.GetPointOnPlolyline(Me, distance)
            End If

        End Function

    End Class
End Namespace
