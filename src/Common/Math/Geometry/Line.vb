Option Strict On
Option Explicit On
Imports ZaltaLor.Extensions

Namespace Common.Math.Geometry
    ''' <summary>
    ''' This class represents an infinite line in three dimensional space
    ''' </summary>
    Public Class Line
        Protected Const Epsilon As Double = 0.000000001
        Protected Const SMALLER_EPSILON As Double = 0.00001

        Private ReadOnly _point As Point3
        Private ReadOnly _direction As Vector3

        ''' <summary>
        ''' A line through point along direction, which is normalized.
        ''' </summary>
        Public Sub New(ByVal point As Point3, ByVal direction As Vector3)
            _point = point
            _direction = direction.norm()
        End Sub

        ''' <summary>
        ''' The line through p1 and p2, directed from p1 to p2.
        ''' </summary>
        Public Sub New(ByVal p1 As Point3, ByVal p2 As Point3)
            Me.New(p1, p2 - p1)
        End Sub

        ''' <summary>
        ''' The line where two planes meet; parallel planes give NaN.
        ''' </summary>
        Public Sub New(ByVal plane1 As Plane3, ByVal plane2 As Plane3)
            Me.New(pointOnBoth(plane1, plane2), Vector3.cross(plane1.normal, plane2.normal))
        End Sub

        ''' <summary>
        ''' With u = n1 x n2, the point (-d1 (n2 x u) - d2 (u x n1)) / u·u lies on both planes.
        ''' </summary>
        Private Shared Function pointOnBoth(ByVal plane1 As Plane3, ByVal plane2 As Plane3) As Point3
            Dim u As Vector3 = Vector3.cross(plane1.normal, plane2.normal)
            Dim p As Vector3 = (1 / u.dotProduct(u)) * (-plane1.d * Vector3.cross(plane2.normal, u) - plane2.d * Vector3.cross(u, plane1.normal))
            Return CType(p, Point3)
        End Function

        ''' <summary>
        ''' Returns the normalized direction vector
        ''' </summary>
        Public ReadOnly Property Direction As Vector3
            Get
                Return _direction
            End Get
        End Property

        ''' <summary>
        ''' Returns the base point of the line
        ''' </summary>
        Public ReadOnly Property Point As Point3
            Get
                Return _point
            End Get
        End Property

        Public Function getPointAt(ByVal t As Double) As Point3
            ' A NaN Direction collapses every position to the base point, ignoring t.
            If Double.IsNaN(Direction.x) OrElse Double.IsNaN(Direction.y) OrElse Double.IsNaN(Direction.z) Then
                Return Point
            Else
                Return Point + t * Direction
            End If
        End Function

        ''' <summary>
        ''' Returns the length between Point of the line and the projected Point onto the Line
        ''' </summary>
        ''' <param name="point">Point to be projected</param>
        ''' <returns>Length of projected Point in Direction from Point of Line</returns>
        Public Function getProjectionComponentOf(ByVal point As Point3) As Double
            Return findProjectionComponentOf(point, Me)
        End Function

        ''' <summary>
        ''' Projects a Point onto the Line
        ''' </summary>
        ''' <param name="point">Point to be projected</param>
        ''' <returns>Projected Point</returns>
        Public Function getProjectedPointOf(ByVal point As Point3) As Point3
            Return projectPointOntoLine(point, Me)
        End Function

        ''' <summary>
        ''' Projects a Point3 onto a Line. Ensures that line and projected point lay in one plane
        ''' </summary>
        Public Shared Function projectPointOntoLine(ByVal point As Point3, ByVal line As Line) As Point3
            Return line.getPointAt(findProjectionComponentOf(point, line))
        End Function

        ''' <summary>
        ''' Returns the length between Point of the line and the point where the projection component of the point is lay on.
        ''' </summary>
        Public Shared Function findProjectionComponentOf(ByVal point As Point3, ByVal line As Line) As Double
            ' This is a signed distance only when Direction has unit length; negative values lie
            ' behind Point. Example: Point (0,0,0), Direction (1,0,0) and point (3,4,0) give 3.
            Return (point - line.Point).dotProduct(line.Direction)
        End Function

        ''' <summary>
        ''' Returns the minimum distance of 2 skewed lines or the distance of the intersection of 2 lines.
        ''' </summary>
        Public Shared Function getSkewDistance(ByVal l1 As Line, ByVal l2 As Line) As Double
            Dim unityVector As Vector3 = l1.Direction.crossProduct(l2.Direction).norm()
            ' Projecting the offset onto the common normal gives the gap; parallel directions give
            ' a zero cross product, so the value is only meaningful for non-parallel lines.
            Return System.Math.Abs(unityVector.dotProduct(l1.Point - l2.Point))
        End Function

        ''' <summary>
        ''' Returns the distance of a Point to a Line
        ''' </summary>
        Public Shared Function getDistance(ByVal point As Point3, ByVal line As Line) As Double
            Dim vPlanePoint As Vector3 = point - line.Point
            Dim vpd As Double = vPlanePoint.dotProduct(line.Direction)
            Dim vpp As Double = vPlanePoint.dotProduct(vPlanePoint)
            ' Pythagoras on the offset, valid for a unit Direction. Example: offset (3,4,0) and
            ' Direction (1,0,0) give 25 - 9 = 16, so the distance is 4.
            Dim dist As Double = vpp - System.Math.Pow(vpd, 2)
            ' Rounding can push the difference slightly below zero, where Sqrt would return NaN.
            If dist < 0 OrElse Double.IsNaN(dist) Then
                Return 0
            Else
                Return System.Math.Sqrt(dist)
            End If
        End Function

        ''' <summary>
        ''' Returns Double.NaN if the projection component of the point is &lt; 0, otherwise the distance between the point and the segment from its projected point to the Point of the line
        ''' </summary>
        Public Shared Function getDistanceDirectionLine(ByVal point As Point3, ByVal line As Line) As Double
            'Project point onto line
            Dim scomp As Double = line.getProjectionComponentOf(point)
            Dim projectedPoint As Point3 = line.getProjectedPointOf(point)
            Dim distance As Double = getDistance(point, line)
            ' A point behind the base point has no distance in the line's direction.
            If scomp < 0 Then
                Return Double.NaN
            End If
            ' The point projects onto the first end of this segment, so the result is normally the
            ' perpendicular distance.
            Return LineSegment.distance(New LineSegment(projectedPoint, line.Point), point)
        End Function

        ''' <summary>
        ''' Returns Tuple with the skewcomponent of l2 in Item1 and the skew component of l2 in Item2. No component if Lines have same Direction.
        ''' </summary>
        Public Shared Function getSkewComponents(ByVal l1 As Line, ByVal l2 As Line) As Tuple(Of Double, Double)
            Dim vCross As Vector3 = l1.Direction.crossProduct(l2.Direction)
            ' Directions this close to parallel have no unique closest pair, so both parameters
            ' are NaN.
            If vCross.magnitude() < SMALLER_EPSILON Then
                Return New Tuple(Of Double, Double)(Double.NaN, Double.NaN)
            Else
                ' Item1 is the parameter along l1 and Item2 the parameter along l2 of the mutually
                ' closest points, in units of each Direction. Example: l1 from (0,0,0) along
                ' (1,0,0) and l2 from (2,-1,0) along (0,1,0) give (2, 1), both at (2,0,0).
                Dim vBetween As Vector3 = (1 / vCross.dotProduct(vCross)) * (l1.Point - l2.Point).crossProduct(vCross)
                Return New Tuple(Of Double, Double)(l2.Direction.dotProduct(vBetween), l1.Direction.dotProduct(vBetween))
            End If
        End Function
    End Class

    ''' <summary>
    ''' This class represents a line in 3D that starts at Point and ends at SecondPoint
    ''' </summary>
    Partial Public Class LineSegment
        Inherits Line

        Private ReadOnly _length As Double

        Public Sub New(ByVal p1 As Point3, ByVal p2 As Point3)
            MyBase.New(p1, p2)
            SecondPoint = p2
            _length = Point3.distanceBetween(p1, p2)
        End Sub

        ''' <summary>
        ''' Returns second point of segment
        ''' </summary>
        Public ReadOnly SecondPoint As Point3

        ''' <summary>
        ''' Returns length of segment
        ''' </summary>
        Public ReadOnly Property Length As Double
            Get
                Return _length
            End Get
        End Property

        ''' <summary>
        ''' Returns a copy of Me with a matrix multiplication of the transformation matrix
        ''' </summary>
        Public Function transfrom(ByVal transformation As Double(,)) As LineSegment
            Return New LineSegment(Me.Point.transform(transformation), Me.SecondPoint.transform(transformation))
        End Function

        ''' <summary>
        ''' Returns a list with a matrix multiplication with the transformation of each segment
        ''' </summary>
        Public Shared Function TransformSegments(ByVal segments As IEnumerable(Of LineSegment), ByVal transform As Double(,)) As List(Of LineSegment)
            Dim segs As New List(Of LineSegment)
            For Each segment As LineSegment In segments
                ' Output order follows the input; an empty input gives an empty list.
                segs.Add(New LineSegment(segment.Point.transform(transform), segment.SecondPoint.transform(transform)))
            Next
            Return segs
        End Function

        ''' <summary>
        ''' Returns a ordered collection of all components of skewComponents of line and segments which are > 0 and not exeeding Epsilon
        ''' </summary>
        ''' <param name="zero_component">Defines how a skewComponent = 0 is treaten (default = False)</param>
        ''' <param name="zero_tolerance">Defines maximal tolerance for skewComponents equal 0 (default = 0.00001)</param>
        Public Shared Function getPositiveComponents(ByVal line As Line, ByVal segments As IEnumerable(Of LineSegment), Optional ByVal zero_component As Boolean = False, Optional ByVal zero_tolerance As Double = SMALLER_EPSILON) As SortedSet(Of Double)
            Dim positiveComponents As New SortedSet(Of Double)
            For Each segment As LineSegment In segments
                Dim component As Double = segment.skewComponent(line)
                ' Without zero_component only strictly positive values pass; with it, zero and
                ' values within zero_tolerance below zero pass too. NaN is rejected in the first
                ' case.
                If (component > 0 AndAlso (Not zero_component)) OrElse ((component >= 0 OrElse component.EffectivelyZero(zero_tolerance)) AndAlso zero_component) Then
                    Dim is_new As Boolean = True
                    For Each element As Double In positiveComponents
                        ' The set iterates in ascending order, so once an element exceeds
                        ' component + Epsilon no near-duplicate can follow.
                        If element > component + Epsilon Then
                            Exit For
                        ElseIf System.Math.Abs(element - component) < Epsilon Then
                            is_new = False
                            Exit For
                        End If
                    Next
                    If is_new Then positiveComponents.Add(component)
                End If
            Next
            Return positiveComponents
        End Function

        ''' <summary>
        ''' Returns a ordered collection of all components of skewComponents of line and segments which are > 0 and not exeeding Epsilon and as values the anlge between line and LineSegment 
        ''' </summary>
        Public Shared Function getPositiveComponentsWithAngles(ByVal line As Line, ByVal segments As IEnumerable(Of LineSegment)) As Dictionary(Of Double, Double)
            Dim positiveComponents As New SortedDictionary(Of Double, Double)
            For Each segment As LineSegment In segments
                Dim component As Double = segment.skewComponent(line)
                If component > 0 Then
                    Dim is_new As Boolean = True
                    For Each element As KeyValuePair(Of Double, Double) In positiveComponents
                        If element.Key > component + Epsilon Then
                            Exit For
                        ElseIf System.Math.Abs(element.Key - component) < Epsilon Then
                            is_new = False
                            Exit For
                        End If
                    Next
                    ' Dictionary.Add throws on an existing key, so an exact duplicate is skipped
                    ' here too.
                    If is_new And Not positiveComponents.ContainsKey(component) Then
                        Dim angle As Double = LineSegment.angleBetween(line, segment)
                        positiveComponents.Add(component, angle)
                    End If
                End If
            Next
            Return New Dictionary(Of Double, Double)(positiveComponents)
        End Function

        Public Shared Function angleBetween(ByVal line As Line, ByVal lineSegment As LineSegment) As Double
            Return Vector3.angleBetween(line.Direction, lineSegment.Direction)
        End Function

        Public Structure ComponentSegment
            Dim lineSegment As LineSegment
            Dim Component As Double
        End Structure

        ''' <summary>
        ''' Returns a Generic List with the ComponentSegments of Components of line between line and segments
        ''' exeeding Epsilon (default 0.00001)
        ''' </summary>
        Public Shared Function getComponentsWithSegments(ByVal line As Line, ByVal segments As IEnumerable(Of LineSegment), Optional zero_tolerance As Double = SMALLER_EPSILON) As List(Of ComponentSegment)
            Dim components As New List(Of ComponentSegment)
            For Each segment As LineSegment In segments
                Dim component As Double = segment.skewComponent(line)
                ' NaN marks a segment whose closest point lies outside it; near-zero components
                ' are excluded as well.
                If component.EffectivelyZero(zero_tolerance) OrElse Double.IsNaN(component) Then
                    Continue For
                End If
                Dim is_new As Boolean = True
                For Each element As ComponentSegment In components.OrderBy(Function(c) c.Component)
                    If element.Component > component + Epsilon Then
                        Exit For
                    ElseIf System.Math.Abs(element.Component - component) < Epsilon Then
                        is_new = False
                        Exit For
                    End If
                Next
                ' Only the first segment per component, within Epsilon, is kept.
                If is_new Then components.Add(New LineSegment.ComponentSegment() With {.lineSegment = segment, .Component = component})
            Next
            Return components
        End Function

        ''' <summary>
        ''' Returns the skewcomponent of segment and returns NaN if line has no intersection with segment in 3d. Assumes that the length of Me is 1. 
        ''' </summary>
        Public Function skewComponent(ByVal line As Line) As Double
            Dim component As Tuple(Of Double, Double) = getSkewComponents(Me, line)
            If component Is Nothing OrElse Double.IsNaN(component.Item1) Then
                Return Double.NaN
            End If
            ' Item2 is the position along the given line and Item1 the position along Me; only the
            ' range of Item1 is tested, not how far apart the lines pass.
            Dim segmentComponent As Double = component.Item2
            Dim lineComponent As Double = component.Item1
            ' The start is tested exactly but the far end allows SMALLER_EPSILON, and comparing
            ' with _length holds only for a unit Direction.
            If 0 <= lineComponent AndAlso (lineComponent <= _length OrElse lineComponent.EffectivelyEquals(_length, SMALLER_EPSILON)) Then
                Return segmentComponent
            Else
                Return Double.NaN
            End If
        End Function

        ''' <summary>
        ''' Computes the boundingbox of a collection of segments
        ''' </summary>
        Public Shared Function BoundingBox(ByVal segments As IEnumerable(Of LineSegment)) As Tuple(Of Point3, Point3)
            ' Null or empty input gives Nothing instead of a box.
            If segments Is Nothing OrElse segments.Count = 0 Then
                Return Nothing
            End If

            Dim points As New List(Of Point3)(From s As LineSegment In segments Select s.Point)
            ' Both end points of every segment take part in the box.
            points.AddRange(From s As LineSegment In segments Select s.SecondPoint)
            Return points.boundingBox()
        End Function

        ''' <summary>
        ''' Checks if the line segment and a line segment intersects
        ''' </summary>
        Public Function intersects(ByVal lineSegment As LineSegment) As Boolean
            Dim lineComp As Double = skewComponent(lineSegment)
            ' The closest point must lie strictly inside lineSegment by 1e-10 at both ends, so
            ' touching at an endpoint is no intersection; a NaN component, as for parallel or
            ' collinear segments, fails both tests and yields False.
            If 10 ^ -10 < lineComp And lineComp < lineSegment._length - 10 ^ -10 Then
                ' Besides the parameter range, the two lines must actually meet within 1e-10.
                If getSkewDistance(Me, lineSegment) < 10 ^ -10 Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns the distance between a LineSegment and a Point3
        ''' </summary>
        Public Shared Function distance(ByVal segment As LineSegment, ByVal point As Point3) As Double
            ' Missing input yields NaN rather than an exception.
            If (point Is Nothing OrElse segment Is Nothing) Then Return Double.NaN
            ' A segment whose Direction fails isValid is treated as its first point.
            If (Not segment.Direction.isValid()) Then Return Point3.distanceBetween(segment.Point, point)

            Dim v As Vector3 = segment.Direction
            Dim q As Point3 = segment.SecondPoint
            Dim p As Point3 = segment.Point
            Dim c1 As Double = q.dotProduct(v)
            Dim c2 As Double = p.dotProduct(v)
            ' These tests treat SecondPoint as the far end along v; a point beyond either end is
            ' measured to that end point.
            If (point.dotProduct(v) >= c1) Then Return (segment.SecondPoint - point).magnitude
            If (point.dotProduct(v) <= c2) Then Return (segment.Point - point).magnitude
            ' Twice the triangle area divided by its base gives the height. Example: ends (0,0,0)
            ' and (4,0,0) with point (1,3,0) give a cross magnitude of 12, divided by 4 gives 3.
            Return (point - segment.SecondPoint).crossProduct(point - segment.Point).magnitude / segment.Length
        End Function
    End Class
End Namespace
