' Extension methods that measure a Polyline, sample points along it and project points onto it,
' working through its Points list and its Segments. The arc-length methods form a round trip:
' getProjectionComponent turns a point into a distance along the polyline, GetPointOnPolyline
' turns a distance back into a point, and getProjectionPoint chains the two but extends past the
' ends instead of clamping. The loop methods (CalculateLoopCenter, CalculateLoopNormal) require
' IsClosed, meaning the last point repeats the first. Most methods screen out null, short or
' NaN-length input first and then return a sentinel (NaN, 0 or Nothing) or throw, so callers must
' check for these.
Imports ZaltaLor.Serialization
Imports System.Runtime.CompilerServices

Namespace Common.Math.Geometry

    Public Module PolylineExtensions

        <Extension>
        Public Function GetDataPackage(p As Polyline) As PolylineDP

            ' The packaging is done entirely by PolylineDP.GetDataPackage; this wrapper only lets
            ' it be called as an extension.
            Return PolylineDP.GetDataPackage(p)

        End Function

        <Extension>
        Public Function GetTransformedPolyline(polyline As Polyline, transformationMatrix As Double(,)) As Polyline

            ' Returns Nothing rather than an empty polyline when there is nothing to transform;
            ' OrElse short-circuits, so Points is never read on a null polyline.
            If polyline Is Nothing OrElse polyline.Points.Count = 0 OrElse transformationMatrix Is Nothing Then Return Nothing

            Dim pointsList As New List(Of Point3)

            For Each pt In polyline.Points

                pointsList.Add(pt.transform(transformationMatrix))

            Next

            Return New Polyline(pointsList)

        End Function

        ''' <summary>  returns the Length of the Polyline
        ''' </summary>
        <Extension>
        Public Function CalculateLength(p As Polyline) As Double
            ' Fewer than two points gives NaN rather than 0, so a caller can tell "no length" from
            ' "zero length".
            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 Then
                Return Double.NaN
            End If

            Dim length As Double = 0
            For Each line In p.Segments
                length += line.Length
            Next

            Return length
        End Function


        ''' <summary>
        ''' Returns the minimum distance between the given Point3  and the Polyline
        ''' </summary>
        ''' <param name="p"></param>
        ''' <param name="point"></param>
        ''' <returns></returns>
        <Extension>
        Public Function CalculateDistance(p As Polyline, point As Point3) As Double
            ' Unlike CalculateLength, degenerate input yields 0 here, which a caller cannot tell
            ' apart from a point lying on the polyline.
            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) Then Return 0

            ' A zero total length means every segment has zero length, so the distance to the
            ' first point stands for the whole polyline.
            If p.Length = 0 Then Return point.distanceTo(p.Points.First)
            Dim distance As Double = Double.PositiveInfinity
            Dim linedistance As Double
            For Each line In p.Segments
                linedistance = LineSegment.distance(line, point)
                distance = System.Math.Min(distance, linedistance)
            Next

            Return distance
        End Function

        ''' <summary>
        ''' Useful for Polylines which are closed, so that if the projection point of the given point does not from a perpendicular line to the given polyline, we have to find the distance between him Point3 even if it is an infinite line
        ''' </summary>
        <Extension>
        Public Function CalculateContinuousDistance(ByRef p As Polyline, point As Point3) As Double

            ' Besides the nearest-segment distance, the end edges are also measured as direction
            ' lines, so a point beyond either end can be measured against that edge's extension
            ' rather than only against the end point.
            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) OrElse p.Length = 0 Then Return 0

            Dim distance As Double = Double.PositiveInfinity
            For Each line In p.Segments
                Dim linedistance = LineSegment.distance(line, point)
                distance = System.Math.Min(distance, linedistance)
            Next

            ' The first edge is built reversed, from the first segment's far point back to its
            ' start, so its direction points outward at the start just as lastEdge points outward
            ' at the end.
            Dim firstEdge As New LineSegment(p.Segments.First.SecondPoint, p.Segments.First.Point)
            Dim lastEdge As New LineSegment(p.Segments.Last.Point, p.Segments.Last.SecondPoint)

            Dim linedistanceF = Line.getDistanceDirectionLine(point, firstEdge)
            Dim linedistanceL = Line.getDistanceDirectionLine(point, lastEdge)
            ' A NaN result from Line.getDistanceDirectionLine is skipped so it cannot replace the
            ' running minimum.
            If Not Double.IsNaN(linedistanceL) Then distance = System.Math.Min(distance, linedistanceL)
            If Double.IsNaN(linedistanceF) Then  'this means that the polyline is a point
                Return distance
            End If

            distance = System.Math.Min(distance, linedistanceF)
            Return distance
        End Function


        <Extension>
        Public Function CalculateLoopCenter(polyline As Polyline) As Vector3

            ' IsClosed returns False for Nothing, so a null polyline also ends up at this
            ' exception.
            If Not IsClosed(polyline) Then Throw New ArgumentException("Cannot calculate line center since polyline is not closed")

            Dim centerVec As New Vector3(0, 0, 0)
            Dim totalArea As Double
            ' Seeds the previous-segment length with the closing segment (second-to-last point to
            ' the last point), which is the segment that leads into the first vertex.
            Dim prevDistance As Double = polyline.Points(polyline.Points.Count - 2).distanceTo(polyline.Points.Last)

            ' Each dequeued vertex is weighted by the length of its outgoing segment plus the
            ' previous segment's length. The first vertex takes the closing segment as its previous
            ' segment. The repeated closing point is never dequeued as pt1, so it adds no weight.
            Dim pointsQ As New Queue(Of Point3)(polyline.Points)
            While pointsQ.Count > 1

                Dim pt1, pt2 As Point3
                pt1 = pointsQ.Dequeue
                pt2 = pointsQ.Peek

                Dim currentDistance = pt1.distanceTo(pt2)

                Dim currentArea = currentDistance + prevDistance

                centerVec += currentArea * pt1.toVector3
                totalArea += currentArea
                prevDistance = currentDistance
            End While

            ' For a unit square (0,0),(1,0),(1,1),(0,1),(0,0) every weight is 1+1=2 and the total
            ' is 8, so the center is (0+1+1+0)*2/8 = 0.5 in x and likewise in y. A zero total, as
            ' with two identical points, leaves the zero vector unscaled.
            If totalArea <> 0 Then
                centerVec = 1 / totalArea * centerVec
            End If

            Return centerVec
        End Function

        <Extension>
        Public Function CalculateCentroid(polyline As Polyline) As Point3
            If polyline Is Nothing Then Throw New ArgumentException("polyline cannot be empty when calculating centroid")
            Dim pointList As New List(Of Point3)
            pointList.AddRange(polyline.Points)
            If polyline.IsClosed Then
                ' Without this removal the first vertex would count twice and pull the centroid
                ' toward it.
                pointList.Remove(pointList.Last()) 'removes the last element of the closed polyline because it is equal with the first
            End If
            Return pointList.Centroid()
        End Function

        <Extension()>
        Public Function CalculateLoopNormal(polyline As Polyline) As Vector3

            If polyline Is Nothing Then Throw New ArgumentNullException(NameOf(polyline))
            If Not IsClosed(polyline) Then Throw New ArgumentException("Cannot calculate line center since polyline is not closed")
            'Sum(x0y1 - x1y0)

            Dim normalVec = New Vector3(0, 0, 0)

            ' Pairs consecutive points, and because the polyline is closed the final pair is the
            ' closing segment. For the counterclockwise unit square in the XY plane the only
            ' nonzero term is z: (1-0)*(1+1)=2, so the normal normalizes to (0,0,1).
            Dim ptCollections = New Queue(Of Point3)(polyline.Points)

            While ptCollections.Count > 1

                Dim pt1 = ptCollections.Dequeue
                Dim pt2 = ptCollections.Peek

                normalVec = currNormal(normalVec, pt1, pt2)

            End While

            normalVec = normalVec.norm()

            If normalVec.magnitude() < Double.Epsilon Then
                normalVec = New Vector3(normalVec.x, 1, normalVec.y)
            End If
            Return normalVec
        End Function

        ''' <summary>
        ''' Adds one segment's terms of Newell's method to the running sum a: each component uses
        ''' the difference of two coordinates times the sum of the third.
        ''' </summary>
        Private Function currNormal(a As Vector3, b As Point3, c As Point3) As Vector3
            Return New Vector3( _
            a.x + (b.y - c.y) * (b.z + c.z),
            a.y + (b.z - c.z) * (b.x + c.x),
           a.z + (b.x - c.x) * (b.y + c.y)
            )
        End Function

        <Extension()>
        Public Function getProjectionComponent(p As Polyline, point As Point3) As Double
            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) OrElse p.Length = 0 Then Return 0

            ' A point whose distance to the origin is NaN or infinite has non-finite coordinates,
            ' and it returns NaN here rather than 0.
            Dim p0Distance As Double = point.distanceTo(New Point3(0, 0, 0))
            If Double.IsNaN(p0Distance) OrElse Double.IsInfinity(p0Distance) Then Return Double.NaN
            Dim MinDistance As Double = Double.PositiveInfinity
            Dim distance As Double
            Dim line2 As LineSegment = Nothing
            For Each line In p.Segments
                distance = LineSegment.distance(line, point)
                ' The strict comparison keeps the earliest segment when two are equally near.
                If distance < MinDistance Then
                    MinDistance = distance
                    line2 = line
                End If
            Next

            Dim lengthBeforeLine As Double = 0

            ' The match uses reference identity, so this relies on p.Segments yielding the same
            ' LineSegment objects on both passes.
            For Each segment In p.Segments
                If segment Is line2 Then Exit For
                lengthBeforeLine += segment.Length
            Next

            ' Arc length is the total length of the segments before the nearest one plus the
            ' offset on that segment; for lengths 3 and 4 with the nearest being the second at
            ' offset 1.5, the result is 4.5.
            Return Line.findProjectionComponentOf(point, line2) + lengthBeforeLine
        End Function

        <Extension()>
        Public Function GetLineSegments(p As Polyline) As List(Of LineSegment)
            If p Is Nothing OrElse p.Points.Count < 2 Then Return Nothing

            Dim lineSegments As New List(Of LineSegment)

            ' n points give n-1 new segments, built fresh on every call rather than taken from
            ' p.Segments.
            For i As Integer = 0 To p.Points.Count - 2
                lineSegments.Add(New LineSegment(p.Points(i), p.Points(i + 1)))
            Next

            Return lineSegments
        End Function

        <Extension>
        Public Function GetApproximateDirection(p As Polyline) As Vector3
            If p Is Nothing OrElse p.Points.Count < 2 Then Return Nothing
            Dim sum As New Vector3(0, 0, 0)
            ' Each segment's Direction is added and the sum normalized, so segments that run in
            ' opposite directions cancel each other.
            For Each line As LineSegment In GetLineSegments(p)
                sum += line.Direction
            Next
            Return sum.norm()
        End Function


        <Extension()>
        Public Function GetPointOnPolyline(ByRef p As Polyline, distanceFromOrigin As Double) As Point3

            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) Then Return Nothing
            ' Distances outside [0, Length] clamp to the end points; getProjectionPoint extends
            ' past the ends instead.
            If distanceFromOrigin >= p.Length Then Return p.Points.Last
            If distanceFromOrigin <= 0 Then Return p.Points.First

            Dim lengthBefore As Double = 0
            Dim correctLine As LineSegment = Nothing
            For Each line In p.Segments
                ' For segment lengths 3 and 4 and distance 5: 5 is not below 3, so lengthBefore
                ' becomes 3; 5 is below 7, so the point lies 2 along the second segment.
                If distanceFromOrigin < lengthBefore + line.Length Then
                    correctLine = line
                    Exit For
                Else
                    lengthBefore += line.Length
                End If
            Next

            ' Covers a walk that ends with no segment matched, returning Nothing instead of a
            ' point.
            If correctLine Is Nothing Then Return Nothing

            Dim componentInLine = distanceFromOrigin - lengthBefore
            Dim correctPoint As Point3 = correctLine.getPointAt(componentInLine)

            Return correctPoint
        End Function

        <Extension()>
        Public Function GetPointOnPolyline(ByRef p As Polyline, point As Point3) As Point3
            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) Then Return Nothing
            ' Finds the point's arc-length position, then maps it back to a point, which clamps
            ' results beyond either end.
            Return GetPointOnPolyline(p, p.getProjectionComponent(point))
        End Function

        <Extension()>
        Public Function getProjectionPoint(ByRef p As Polyline, distance As Double) As Point3

            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) OrElse p.Length = 0 Then Return Nothing
            ' Past the end, the distance is re-based onto the last segment's start: total length
            ' 10, last segment 4, distance 12 gives 12-10+4 = 6, which is 2 beyond the end point.
            If distance >= p.length Then
                Dim lastsegment As LineSegment = p.GetLineSegments.Last
                Dim newDistance = distance - p.length + lastsegment.Length
                Return lastsegment.getPointAt(newDistance)
            End If

            If distance <= 0 Then
                Dim firstSegment As LineSegment = p.GetLineSegments.First
                ' A non-positive distance is passed unchanged to getPointAt on the first segment,
                ' so the offset is measured from the start.
                Return firstSegment.getPointAt(distance)
            Else
                Return GetPointOnPolyline(p, distance)
            End If

        End Function

        <Extension()>
        Public Function getProjectionPoint(p As Polyline, point As Point3) As Point3
            Dim p0Distance As Double = point.distanceTo(New Point3(0, 0, 0))
            If p Is Nothing OrElse p.Points Is Nothing OrElse p.Points.Count < 2 OrElse Double.IsNaN(p.Length) OrElse p.Length = 0 Then Return Nothing
            If Double.IsNaN(p0Distance) OrElse Double.IsInfinity(p0Distance) Then Return Nothing

            ' Same end handling as the distance overload, applied to the point's arc-length
            ' position.
            Dim Xdistance = p.getProjectionComponent(point)

            'If point is not at one of the two ends of the Polyline,  (if it is at one end we save time and calculations by returning the end point
            If Xdistance >= p.Length Then
                Dim lastsegment As LineSegment = p.GetLineSegments.Last
                Dim newDistance = Xdistance - p.length + lastsegment.Length
                Return lastsegment.getPointAt(newDistance)
            End If

            If Xdistance <= 0 Then
                Dim firstSegment As LineSegment = p.GetLineSegments.First
                Return firstSegment.getPointAt(Xdistance)
            Else
                Return GetPointOnPolyline(p, Xdistance)
            End If
        End Function

        <Extension()>
        Public Function IsClosed(p As Polyline) As Boolean
            If p Is Nothing OrElse p.Points.Count < 2 Then Return False
            ' Closure depends on Point3's = operator between the first and last points.
            Return p.Points.First = p.Points.Last
        End Function

        <Extension()>
        Public Function CloneSection(p As Polyline, start As Double, ending As Double) As Polyline
            ' Start and ending are passed unchanged to PolylineFactory.CreateSection, which does
            ' all the section work.
            Return PolylineFactory.CreateSection(p, start, ending)
        End Function

        <Extension()>
        Public Function Clone(p As Polyline) As Polyline
            ' The copy comes entirely from PolylineFactory.JSONClone; this method adds no checks
            ' of its own.
            Return PolylineFactory.JSONClone(p)
        End Function
    End Module

End Namespace
