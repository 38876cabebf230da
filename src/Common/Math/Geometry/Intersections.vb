Imports System.Drawing
Imports iRing.Utilities.Extensions.SystemGraphics
Imports ZaltaLor.Extensions

Namespace Common.Math.Geometry
Public Module Intersections

    ''' <summary>
    ''' Only Intersects(LineSegment, LineSegment) uses this. The other methods use their own literal
    ''' tolerances.
    ''' </summary>
    Const disttol As Double = 0.0000000001

    ''' <summary>
    ''' Returns (x, y) where coordinates are given by the parameter of intersection on the ray.
    ''' </summary>
    Public Function CircleRayIntersection_Components(ByVal circle As Circle, ByVal ray As Ray2) As List(Of Double)
        If circle Is Nothing Then Throw New ArgumentException("Empty circle.")
        If circle.CenterPoint Is Nothing Then Throw New ArgumentException("Empty circle center point.")
        If ray Is Nothing Then Throw New ArgumentException("Empty ray")
        If ray.Direction Is Nothing Then Throw New ArgumentException("Empty ray direction vector.")

        Dim fromRayOriginToCircleCenter As Vector2 = ray.Origin - circle.CenterPoint
        Dim a As Double = ray.Direction.dotProduct(ray.Direction)
        Dim b As Double = 2 * ray.Direction.dotProduct(fromRayOriginToCircleCenter)
        ' This solves |O + tD - C|² = r² for t. For example, with center (0,0), r = 1, O = (-2,0)
        ' and D = (1,0): a = 1, b = -4, c = 3, so t = 1 and 3, giving the points (-1,0) and (1,0).
        Dim c As Double = fromRayOriginToCircleCenter.dotProduct(fromRayOriginToCircleCenter) - circle.Radius * circle.Radius
        Dim list As List(Of Double) = Equations.Quadratic(a, b, c)

        Return list
    End Function

    Public Function CircleRayIntersection_Points(ByVal circle As Circle, ByVal ray As Ray2) As List(Of Point2)
        If circle Is Nothing Then Throw New ArgumentException("Empty circle.")
        If circle.CenterPoint Is Nothing Then Throw New ArgumentException("Empty circle center point.")
        If ray Is Nothing Then Throw New ArgumentException("Empty ray")
        If ray.Direction Is Nothing Then Throw New ArgumentException("Empty ray direction vector.")

        Dim comps As List(Of Double) = CircleRayIntersection_Components(circle, ray)
        Dim ptList As New List(Of Point2)

        ' With no roots the caller still gets an empty list, never Nothing.
        If Not comps Is Nothing Then

            For Each compVal As Double In comps
                ptList.Add(ray.PointAt(compVal))
            Next

        End If

        Return ptList
    End Function

    Public Function CircleLineSegmentIntersection_Components(ByVal circle As Circle, ByVal line As Line2) As List(Of Double)
        If circle Is Nothing Then Throw New ArgumentException("Empty circle.")
        If circle.CenterPoint Is Nothing Then Throw New ArgumentException("Empty circle center point.")
        If line Is Nothing Then Throw New ArgumentException("Empty line")
        If line.Direction Is Nothing Then Throw New ArgumentException("Empty line direction vector.")


        ' The Line2 is used as a ray, so the roots are parameters on its own origin and direction.
        Dim comps As List(Of Double) = CircleRayIntersection_Components(circle, line)
        ' Only parameters for which line.PointAt yields a point are kept.
        comps.RemoveAll(Function(s As Double) line.PointAt(s) Is Nothing)
        Return comps
    End Function

    Public Function CircleLineSegmentIntersection_Points(ByVal circle As Circle, ByVal line As Line2) As List(Of Point2)
        If circle Is Nothing Then Throw New ArgumentException("Empty circle.")
        If circle.CenterPoint Is Nothing Then Throw New ArgumentException("Empty circle center point.")
        If line Is Nothing Then Throw New ArgumentException("Empty line")
        If line.Direction Is Nothing Then Throw New ArgumentException("Empty line direction vector.")

        Dim comps As List(Of Double) = CircleLineSegmentIntersection_Components(circle, line)
        Dim ptList As New List(Of Point2)

        If Not comps Is Nothing Then

            For Each compVal As Double In comps
                ptList.Add(line.PointAt(compVal))
            Next

        End If

        Return ptList
    End Function

    ''' <summary>
    ''' Returns the line defined by the intersection of two planes.
    ''' </summary>
    Public Function LineIntersectionBetweenPlanes(ByVal plane1 As Plane3, ByVal plane2 As Plane3) As Line
        If plane1 Is Nothing OrElse plane2 Is Nothing Then
            Throw New ArgumentException("Empty planes.")
        End If
        Dim l As New Line(plane1, plane2)

        Return l
    End Function

    Public Function Intersects(ByVal ls1 As LineSegment, ByVal ls2 As LineSegment) As Boolean
        Dim sc As Double
        Dim truth As Boolean

        sc = ls1.skewComponent(ls2)
        ' The crossing must lie strictly inside ls2, more than disttol from either end, so
        ' touching at an end of ls2 does not count.
        truth = disttol < sc And sc < ls2.Length - disttol
        If truth Then
            ' The lines must also come within disttol of each other. Otherwise they pass by in 3D
            ' without meeting.
            If Line.getSkewDistance(ls1, ls2) < disttol Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Used for finding where ls1 hits ls2 when a continuous road is being laid out i.e. the snapping is in progress
    ''' </summary>
    ''' <param name="l1">Snapping on start point is the first point, snapping on end point is second point</param>
    ''' <param name="l2">Previously laid out segment that l1 hits. We must calculate a point somewhere on the segment. The way this point is calculated is using the slope of l2 and same point as l1 can hit the other
    ''' end of l2</param>
    Public Function GetLineSegFLineSegFContinousIntersection(ByVal l1 As LineSegmentF, ByVal l2 As LineSegmentF) As PointF
        Dim m1, m2, b1, b2, x, y As Single
        ' Slopes are computed in Single. A vertical segment gives an infinite slope, and a segment
        ' whose ends coincide gives NaN (0/0).
        m1 = (l1.P2.Y - l1.P1.Y) / (l1.P2.X - l1.P1.X)
        b1 = l1.P1.Y - m1 * l1.P1.X
        m2 = (l2.P2.Y - l2.P1.Y) / (l2.P2.X - l2.P1.X)
        b2 = l2.P1.Y - m2 * l2.P1.X

        ' NaN on both means both segments have zero length. They are compared by X only.
        If Double.IsNaN(m1) AndAlso Double.IsNaN(m2) Then
            If l1.P1.X <> l2.P2.X Then
                Return New PointF(Single.NaN, Single.NaN)
            Else
                Return l1.P1
            End If
        End If

        ' When l1 is vertical, the result takes l1's X and evaluates l2's line there. The mirror
        ' case does the same for l2.
        If Double.IsNaN(m1) OrElse Double.IsInfinity(m1) Then
            Return New PointF(l1.P2.X, m2 * l1.P2.X + b2)
        ElseIf Double.IsNaN(m2) OrElse Double.IsInfinity(m2) Then
            Return New PointF(l2.P2.X, m1 * l2.P2.X + b1)
        End If

        ' This comes from equating m1·x + b1 with m2·x + b2. For y = x and y = -x + 2: x = (0 - 2)
        ' / (-1 - 1) = 1 and y = 1. The point lies on the extended lines and is not checked
        ' against either segment.
        x = (b1 - b2) / (m2 - m1)
        y = (x * m1) + b1

        Return New PointF(x, y)
    End Function

    Public Function GetIntersectionPoints(ByVal ls As LineSegmentF, ByVal segments As List(Of LineSegmentF)) As List(Of PointF)
        Dim retVal As New List(Of PointF)
        For Each seg As LineSegmentF In segments
            If Not LineSegmentF.Intersection(ls, seg) Then
                Continue For
            End If
            Dim p As PointF = LineSegmentF.InstersectionPoint(ls, seg)
            If Not p.IsValid(1000000000.0) Then
                'Means there is a continuous overlap 
                'ie get the segment representing the overlapping part and then add its points, assuming neither point is already present
                Dim overlapSegment As LineSegmentF = LineSegmentF.GetOverlappingSegment(ls, seg)
                ' Contains uses exact PointF equality, so points that differ only by rounding are
                ' both kept.
                If Not retVal.Contains(overlapSegment.P1) Then
                    retVal.Add(overlapSegment.P1)
                End If
                If Not retVal.Contains(overlapSegment.P2) Then
                    retVal.Add(overlapSegment.P2)
                End If
            Else
                If Not retVal.Contains(p) Then
                    retVal.Add(p)
                End If
            End If


        Next
        Return retVal
    End Function

    Public Function GetPolylineFIntersections(ByVal pl1 As PolylineF, ByVal pl2 As PolylineF) As List(Of PointF)
        Dim retVal As New List(Of PointF)
        For Each seg As LineSegmentF In pl1.Segments
            Dim points As List(Of PointF) = GetIntersectionPoints(seg, pl2.Segments)
            For Each x As PointF In points
                ' Adjacent segments of pl1 share vertices, so a crossing at a vertex is found
                ' twice and kept once.
                If Not retVal.Contains(x) Then
                    retVal.Add(x)
                End If
            Next
        Next
        Return retVal
    End Function

    Public Function GetPolylineFContinuousIntersection(ByVal pl1 As PolylineF, ByVal pl2 As PolylineF) As List(Of PointF)
        Dim retVal As New List(Of PointF)
        For Each seg1 As LineSegmentF In pl1.Segments
            For Each seg2 As LineSegmentF In pl2.Segments
                Dim p As PointF = GetLineSegFLineSegFContinousIntersection(seg1, seg2)
                If Not (Single.IsNaN(p.X) OrElse Single.IsInfinity(p.X) OrElse Single.IsNaN(p.Y) OrElse Single.IsInfinity(p.Y)) Then
                    retVal.Add(p)
                End If
            Next
        Next
        Return retVal
    End Function

    Public Function Intersects(ByVal ls As LineSegmentF, ByVal cp As ComplexPolygonF) As Boolean
        ' Only boundary crossings count. A segment lying wholly inside the polygon or inside a
        ' hole gives False.
        If Intersects(ls, cp.OutsidePolygon) Then
            Return True
        Else
            For Each p As PolygonF In cp.PolygonHoles
                If Intersects(ls, p) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Public Function Intersects(ByVal ls As LineSegmentF, ByVal p As PolygonF) As Boolean
        For Each segment As LineSegmentF In p.Segments
            If LineSegmentF.Intersection(ls, segment) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetIntersectionPoints(ByVal ls As LineSegmentF, ByVal cp As ComplexPolygonF) As List(Of PointF)
        Dim retVal As New List(Of PointF)
        ' The outer-boundary points are already free of duplicates. Hole points are checked
        ' against everything gathered so far.
        retVal.AddRange(GetIntersectionPoints(ls, cp.OutsidePolygon))
        For Each p As PolygonF In cp.PolygonHoles
            Dim points As List(Of PointF) = GetIntersectionPoints(ls, p)
            For Each x As PointF In points
                If Not retVal.Contains(x) Then
                    retVal.Add(x)
                End If
            Next
        Next
        Return retVal
    End Function

    Public Function GetIntersectionPoints(ByVal ls As LineSegmentF, ByVal p As PolygonF) As List(Of PointF)
        Return GetIntersectionPoints(ls, p.Segments)
    End Function

    ''' <summary>
    ''' Finds the intersection point of a plane and the reference line of a piecewise linear path.
    ''' </summary>
    ''' <param name="path">A piecewise linear path with a valid reference line corresponding to the
    ''' collection of points in the path.</param>
    ''' <param name="plane">The plane to find the intersection of.</param>
    ''' <returns>The intersection point between the plane and the path's reference line, or Nothing if there are any errors, or
    ''' if no intersection point between plane and ref line exists.</returns>
    Public Function FindIntersectionOfReferenceLineAndPlane(ByVal path As PiecewiseLinearPath3, ByVal plane As Plane3) As Point3
        If path Is Nothing Then Return Nothing
        Dim bad As Boolean = plane Is Nothing
        If bad Then
            Return Nothing
        End If
        Dim refline As Point3 = path.intersectionPoint(plane)
        If refline Is Nothing Then
            'Reference line doesn't exist, so take the closest point to plane
            Dim segs As IEnumerable(Of LineSegment) = path.GetSegments
            Dim singleSegment As Boolean = segs.Count = 1
            If singleSegment Then
                Dim onlySegment As LineSegment = segs.First
                refline = LineIntersectionPoint(plane, onlySegment)
            Else
                Dim firstsegment As LineSegment = segs.First
                Dim lastsegment As LineSegment = segs.Last
                ' With several segments, the path end nearer to the plane is chosen, and its end
                ' segment is extended to meet the plane.
                Dim distFirst As Double = plane.distanceTo(firstsegment.Point)
                Dim distLast As Double = plane.distanceTo(lastsegment.SecondPoint)
                If distFirst < distLast Then
                    refline = LineIntersectionPoint(plane, firstsegment)
                Else
                    refline = LineIntersectionPoint(plane, lastsegment)
                End If
            End If
        End If
        Return refline
    End Function

    ''' <summary>
    ''' Calculates intersection component using the reference line.
    ''' </summary>
    ''' <param name="path">A piecewise linear path with a valid reference line corresponding to the
    ''' collection of points in the path.</param>
    ''' <param name="plane">The plane to find the intersection of.</param>
    ''' <returns>The component value for the intersection point between the plane and the path's reference line.</returns>
    Public Function IntersectionComponent_PlanePath(ByVal path As PiecewiseLinearPath3, ByVal plane As Plane3) As Double
        Dim refline As Point3 = FindIntersectionOfReferenceLineAndPlane(path, plane)
        ' The result is a position along the polyline through the path's points, not a point.
        Dim polyline As New Polyline(path.points.ToList)
        Dim component As Double = polyline.getProjectionComponent(refline)
        Return component
    End Function


    ''' <summary>
    ''' Returns the points where the Polyline intersects the plane.
    ''' </summary>
    ''' <param name="plane">Plane to check.</param>
    ''' <param name="polyline">Polyline to check.</param>
    ''' <returns>A list of intersection points between the plane and the polyline. The list
    ''' may be empty if there is no intersection.</returns>
    Public Function PolylineIntersectionPoints(ByVal plane As Plane3, ByVal polyline As Polyline) As List(Of Point3)

        If polyline Is Nothing OrElse polyline.Segments Is Nothing OrElse plane Is Nothing Then Return New List(Of Point3)

        Dim points As New List(Of Point3)

        ' SegmentIntersectionPoint accepts a small tolerance past both ends. A plane through a
        ' shared vertex is therefore returned once for each adjoining segment.
        For Each segment As LineSegment In polyline.Segments
            Dim pt As Point3 = SegmentIntersectionPoint(segment, plane)
            If Not pt Is Nothing Then
                points.Add(pt)
            End If
        Next

        Return points

    End Function

    ''' <summary>
    ''' Returns the points where the polyline intersects the plane or, if there are none, the intersection
    ''' of the plane with the extended first or last segment.
    ''' </summary>
    ''' <param name="plane">Plane to check.</param>
    ''' <param name="polyline">Polyline to check.</param>
    ''' <returns>A list of intersection points between the plane and the polyline. The list
    ''' may be empty if there is no intersection.</returns>
    Public Function ContinuousPolylineIntersectionPoints(ByVal plane As Plane3, ByVal polyline As Polyline) As List(Of Point3)

        ' An empty segment list returns here, before Segments.First is reached.
        If polyline Is Nothing OrElse polyline.Segments Is Nothing OrElse polyline.Segments.Count = 0 OrElse plane Is Nothing Then Return New List(Of Point3)

        Dim points As List(Of Point3) = PolylineIntersectionPoints(plane, polyline)

        If points.Count > 0 Then
            Return points
        End If

        'The points returned also account for the plane lying before the first segment
        'or after the last segment.
        If LineIntersectionComponent(plane, polyline.Segments.First) < 0 Then
            'component less than 0 means the plane lies before the start point of the first segment
            Return New List(Of Point3)(New Point3() {LineIntersectionPoint(plane, polyline.Segments.First)})
        ElseIf LineIntersectionComponent(plane, polyline.Segments.Last) > 0 Then
            Return New List(Of Point3)(New Point3() {LineIntersectionPoint(plane, polyline.Segments.Last)})
        Else
            'no intersection
            Return New List(Of Point3)
        End If

    End Function

    ''' <summary>
    ''' This applies the same tests as ContinuousPolylineIntersectionPoints, but it returns the
    ''' polyline's end vertex instead of extending the end segment to the plane.
    ''' </summary>
    Public Function PolylineIntersectionPointProjectedEnd(ByVal plane As Plane3, ByVal polyline As Polyline) As List(Of Point3)

        If polyline Is Nothing OrElse polyline.Segments Is Nothing OrElse polyline.Segments.Count = 0 OrElse plane Is Nothing Then Return New List(Of Point3)

        Dim points As List(Of Point3) = PolylineIntersectionPoints(plane, polyline)

        If points.Count > 0 Then
            Return points
        End If

        'The points returned also account for the plane lying before the first segment
        'or after the last segment.
        If LineIntersectionComponent(plane, polyline.Segments.First) < 0 Then
            'component less than 0 means the plane lies before the start point of the first segment
            Return New List(Of Point3)(New Point3() {polyline.Points.First})
        ElseIf LineIntersectionComponent(plane, polyline.Segments.Last) > 0 Then
            Return New List(Of Point3)(New Point3() {polyline.Points.Last})
        Else
            'no intersection
            Return New List(Of Point3)
        End If

    End Function


    ''' <summary>
    ''' Returns the point where the segment intersects the plane.
    ''' </summary>
    ''' <param name="segment">Segment to check.</param>
    ''' <param name="plane">Plane to check.</param>
    ''' <returns>The intersection point between the segment and the plane. Returns Nothing if there is no
    ''' intersection.</returns>
    Public Function SegmentIntersectionPoint(ByVal segment As LineSegment, ByVal plane As Plane3) As Point3

        If segment Is Nothing OrElse plane Is Nothing Then Return Nothing

        Dim component As Double = LineIntersectionComponent(plane, segment)
        ' The 1e-6 margin on both sides lets a plane through an endpoint count despite rounding.
        ' The component is compared with Length, so it is read as a distance along the segment.
        If component < -0.000001 Or component > segment.Length + 0.000001 Then
            Return Nothing
        End If

        Return segment.getPointAt(component)

    End Function

    ''' <summary>
    ''' Return the intersection point between the line and the plane.
    ''' </summary>
    ''' <param name="plane">Plane to intersect with.</param>
    ''' <param name="line">Line to intersect with.</param>
    ''' <returns>The intersection point between the line and plane. Returns Nothing if the plane or the line is Nothing.</returns>
    Public Function LineIntersectionPoint(ByVal plane As Plane3, ByVal line As Line) As Point3

        If plane Is Nothing OrElse line Is Nothing Then Return Nothing
        Return line.getPointAt(LineIntersectionComponent(plane, line))

    End Function

    ''' <summary>
    ''' Calculate the parametric value for the intersection point between the line and the plane.  
    ''' the parametric value is the distance the intersection point in the direction of the line.
    ''' </summary>
    ''' <param name="plane">Plane to check.</param>
    ''' <param name="line">Line to check.</param>
    ''' <returns>The value to get the intersection point. PositiveInfinity is returned if the denominator is 0 (the line and plane are parallel),
    ''' NaN if the plane or the line is Nothing.</returns>
    Public Function LineIntersectionComponent(ByVal plane As Plane3, ByVal line As Line) As Double
        If plane Is Nothing Then Return Double.NaN
        Dim denominator As Double
        Dim component As Double

        If line Is Nothing Then Return Double.NaN

        denominator = plane.normal.dotProduct(line.Direction)
        ' Only an exact zero counts as parallel. A nearly parallel line gives a very large
        ' component.
        If denominator = 0 Then

            Return Double.PositiveInfinity
        End If

        ' The plane is n·X + d = 0 and the line is X = P + tD, which gives t = (-d - n·P) / (n·D).
        ' For example, the plane z = 5 has n = (0,0,1) and d = -5; with P = (0,0,0) and D =
        ' (0,0,1), t = 5.
        component = (-plane.d - line.Point.dotProduct(plane.normal)) / denominator

        Return component

    End Function

    Public Function ExistsOnPlane(ByVal plane As Plane3, ByVal pt As Point3) As Boolean

        ' The dot product is the distance times the normal's length, so the 1e-5 tolerance is a
        ' true distance only for a unit normal.
        Return ((pt - plane.arbitraryPoint).dotProduct(plane.normal).EffectivelyZero(0.00001))

    End Function

    Public Function GetIntersections(ByVal line As Line, ByVal aabb As AxisAlignedBoundingBox3) As List(Of Point3)
        Dim points As New List(Of Point3)
        If line Is Nothing OrElse aabb Is Nothing Then Return points

        ' The planes are y = YMin, y = YMax, z = ZMax, z = ZMin, x = XMin and x = XMax. Each is
        ' unbounded, and the box test at the end keeps only points on the box.
        Dim plane1 As New Plane3(New Point3(aabb.XMin, aabb.YMin, aabb.ZMin), New Vector3(0, 1, 0))
        Dim plane2 As New Plane3(New Point3(aabb.XMin, aabb.YMax, aabb.ZMin), New Vector3(0, 1, 0))
        Dim plane3 As New Plane3(New Point3(aabb.XMin, aabb.YMin, aabb.ZMax), New Vector3(0, 0, 1))
        Dim plane4 As New Plane3(New Point3(aabb.XMin, aabb.YMin, aabb.ZMin), New Vector3(0, 0, 1))
        Dim plane5 As New Plane3(New Point3(aabb.XMin, aabb.YMin, aabb.ZMin), New Vector3(1, 0, 0))
        Dim plane6 As New Plane3(New Point3(aabb.XMax, aabb.YMin, aabb.ZMin), New Vector3(1, 0, 0))

        Dim intersections As New List(Of Point3)
        Dim int1 As Point3 = LineIntersectionPoint(plane1, line)
        Dim int2 As Point3 = LineIntersectionPoint(plane3, line)
        Dim int3 As Point3 = LineIntersectionPoint(plane5, line)
        Dim int4 As Point3 = LineIntersectionPoint(plane2, line)
        Dim int5 As Point3 = LineIntersectionPoint(plane4, line)
        Dim int6 As Point3 = LineIntersectionPoint(plane6, line)

        intersections.Add(int1)
        ' A line through a box edge or corner meets two or three face planes at the same point, so
        ' near-duplicates within 1e-6 are dropped.
        If Not intersections.ContainsPoint(int2, 0.000001) Then intersections.Add(int2)
        If Not intersections.ContainsPoint(int3, 0.000001) Then intersections.Add(int3)
        If Not intersections.ContainsPoint(int4, 0.000001) Then intersections.Add(int4)
        If Not intersections.ContainsPoint(int5, 0.000001) Then intersections.Add(int5)
        If Not intersections.ContainsPoint(int6, 0.000001) Then intersections.Add(int6)

        If intersections.Count > 0 Then
            ' Walk backwards so RemoveAt does not shift entries not yet visited.
            For i As Integer = intersections.Count - 1 To 0 Step -1
                Dim p As Point3 = intersections(i)

                ' A face plane parallel to the line gives an infinite component, so its point has
                ' non-finite coordinates and is removed.
                Dim bad As Boolean = Double.IsNaN(p.x) OrElse Double.IsInfinity(p.x) OrElse Double.IsNaN(p.y) OrElse Double.IsInfinity(p.y) OrElse Double.IsNaN(p.z) OrElse Double.IsInfinity(p.z)
                If bad Then
                    intersections.RemoveAt(i)
                End If
            Next
        End If

        If intersections.Count > 0 Then

            For Each p As Point3 In intersections
                ' This keeps only points on the box, within 1e-6.
                If aabb.Contains(p, 0.000001) AndAlso Not points.ContainsPoint(p, 0.000001) Then points.Add(p)
            Next

        End If

        Return points
    End Function

    Public Function IntersectionPiecewiselinearPath3Plane3(ByVal pwlp As PiecewiseLinearPath3, ByVal plane As Plane3) As Double
        Dim truth As Boolean = Not pwlp Is Nothing AndAlso Not plane Is Nothing

        If truth = False Then
            Throw New ArgumentException("Either the path argument or the plane argument is not an instance of an object.")
        End If

        Return pwlp.intersectionParameter(plane)
    End Function

    Public Function IntersectionPointFromPiecewiseLinearPath3Plane3(ByVal pwlp As PiecewiseLinearPath3, ByVal plane As Plane3) As Point3
        Dim truth As Boolean = Not pwlp Is Nothing AndAlso Not plane Is Nothing

        If truth = False Then
            Throw New ArgumentException("Either the path argument or the plane argument is not an instance of an object.")
        End If

        Return pwlp.intersectionPoint(plane)
    End Function

    Public Function ContinuousIntersectionPointFromPiecewiseLinearPath3Plane3(ByVal pwlp As PiecewiseLinearPath3, ByVal plane As Plane3) As Point3
        Dim truth As Boolean = Not pwlp Is Nothing AndAlso Not plane Is Nothing

        If truth = False Then
            Throw New ArgumentException("Either the path argument or the plane argument is not an instance of an object.")
        End If
        ' This is the shared method on PiecewiseLinearPath3, not the function of the same name in
        ' this module.
        Return PiecewiseLinearPath3.FindIntersectionOfReferenceLineAndPlane(pwlp, plane)
    End Function

    Public Function IntersectionComponentPlanePath(ByVal path As PiecewiseLinearPath3, ByVal plane As Plane3) As Double
        ' This throws on a null path or plane, where IntersectionComponent_PlanePath does not
        ' guard first.
        Dim point As Point3 = ContinuousIntersectionPointFromPiecewiseLinearPath3Plane3(path, plane)
        Dim polyline As New Polyline(path.points.ToList)
        Dim component As Double = polyline.getProjectionComponent(point)
        Return component
    End Function

    ''' <summary>
    ''' Returns the intersection point, if it exists, with the triangle and the a line segment. 
    ''' Takes into account the vertices order so as to determine insideness in a consistent manner.
    ''' </summary>
    ''' <param name="a">The first point of the triangle.</param>
    ''' <param name="b">The second point of the triangle.</param>
    ''' <param name="c">The third point of the triangle.</param>
    ''' <param name="d">The line segment to intersect the triangle with.</param>
    ''' <returns>Returns the intersection point or Nothing if the intersection point does not exist.</returns>
    Private Function _IntersectionTriangleAndSegment(ByVal a As Point3, ByVal b As Point3, ByVal c As Point3, ByVal d As LineSegment) As Point3
        Dim ab As Vector3 = b - a
        Dim ac As Vector3 = c - a
        Dim n As Vector3 = Vector3.cross(d.Direction, ac)
        Dim det As Double = Vector3.dotProduct(ab, n)

        ' A near-zero det means the segment runs parallel to the triangle's plane. The tolerance
        ' is absolute and does not scale with the triangle's size.
        If det.EffectivelyZero(0.00001) Then Return Nothing

        Dim invdet As Double = 1 / det
        Dim ap As Vector3 = d.Point - a
        Dim u As Double = Vector3.dotProduct(ap, n) * invdet

        ' u and v are the barycentric weights of b and c. The point is inside only when u >= 0, v
        ' >= 0 and u + v <= 1.
        If u < 0 OrElse u > 1 Then Return Nothing

        Dim e As Vector3 = Vector3.cross(ap, ab)
        Dim v As Double = Vector3.dotProduct(d.Direction, e) * invdet
        If v < 0 OrElse u + v > 1 Then Return Nothing

        Dim t As Double = Vector3.dotProduct(ac, e) * invdet

        ' t is measured in units of d.Direction, so comparing it with d.Length treats Direction as
        ' unit length. A hit at the segment's own start point, where t is effectively zero, is not
        ' reported.
        If t.EffectivelyZero(0.00001) OrElse t > d.Length OrElse t < 0 Then Return Nothing

        Return d.getPointAt(t)
    End Function

    Public Function IntersectionLineSegmentMesh(ByVal lineS As LineSegment, ByVal m As Mesh) As Point3()
        ' Use Moller-Trumbore triangle intersection algorithm.
        Dim l As List(Of Point3) = New List(Of Point3)
        ' With zero length, no t can be both above zero and at most Length, so return an empty
        ' array straight away.
        If lineS.Length.EffectivelyZero(0.00001) Then
            Return l.ToArray
        End If
        For Each tPtInd As TrianglePointIndexSet In m.TriangleIndices
            ' Vertices are passed as P3, P2, P1. Because det may have either sign, a triangle is
            ' hit from both faces, so this order only decides which vertex plays the role of a.
            Dim newP As Point3 = _IntersectionTriangleAndSegment(m.Points(tPtInd.P3), m.Points(tPtInd.P2), m.Points(tPtInd.P1), lineS)

            If Not newP Is Nothing Then
                ' A segment through a shared mesh edge or vertex hits each adjoining triangle at
                ' the same point, so that point is kept once.
                If Not l.Contains(newP) Then
                    l.Add(newP)
                End If
            End If
        Next
        Return l.ToArray
    End Function
End Module
End Namespace
