' Models a 3D polyline of at least two points whose total length is computed once and cached in
' _length, so that a parameter t from 0.0 to 1.0 stands for a fraction of that arc length.
' getPointAt and getSegmentAt turn t into a position by walking the segments and subtracting their
' lengths, while getProjectedComponent does the reverse and turns a point into t.
' intersectionParameter finds where the path first crosses a plane and gives that as t, and
' intersectionPoint passes that t to getPointAt. Any code that sets _points must then call
' CalculateLength, as the constructor and transform both do. Paths are saved either by
' writeToStream or through the DataSaveClass object, which rebuilds them with the public
' constructor.
Imports System.Drawing
Imports System.IO

Namespace Common.Math.Geometry
Partial Public Class PiecewiseLinearPath3
    Implements IEquatable(Of PiecewiseLinearPath3)
    ''' <summary>
    ''' Holds the vertices in order; a path built through the public constructor has at least two.
    ''' </summary>
    Private _points() As Point3
    ''' <summary>
    ''' Sum of all segment lengths, cached by CalculateLength and used as the divisor that maps
    ''' distances to t.
    ''' </summary>
    Private _length As Double
    Public Property ImportedColor As Color = Color.Empty
    ''' <summary>
    ''' Threshold for treating a signed plane value or a parameter as exactly zero or one.
    ''' </summary>
    Const Tolerance As Double = 0.0000001
    ''' <summary>
    ''' Used only by transform, which fills _points itself and so skips the two-point check.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(ByVal points As ICollection(Of Point3))
        If points Is Nothing OrElse points.Count < 2 Then
            Throw New Exception("cannot create a curve with less than 2 elements")
        End If

        ' The points are copied into a private array, so later changes to the caller's collection
        ' do not change this path.
        _points = points.ToArray()
        CalculateLength()
    End Sub
    Public ReadOnly Property length() As Double
        Get
            Return _length
        End Get
    End Property

    Public ReadOnly Property points() As IList(Of Point3)
        Get
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of Point3)(_points)
        End Get
    End Property

    Public ReadOnly Property FirstPoint As Point3
        Get
            Return _points(0)
        End Get
    End Property
    Public ReadOnly Property LastPoint As Point3
        Get
            Return _points(_points.Count - 1)
        End Get
    End Property

    Public ReadOnly Property PointCount As Integer
        Get
            Return _points.Count
        End Get
    End Property

    Public Function getPointAt(ByVal t As Double) As Point3
        If t < 0.0 Or t > 1.0 Then
            Throw New ArgumentException(String.Format("the parameter [{0}] is not between 0.0 and 1.0 inclusively", t.ToString()))
        End If

        ' Example: for (0,0,0),(3,0,0),(3,4,0) the length is 7, so t=0.5 gives d=3.5. The first
        ' segment (3) is shorter, leaving d=0.5, and the second gives (3,0.5,0).
        Dim d As Double = t * _length
        'the length at which t lies

        For i As Integer = 0 To points.Count - 2
            Dim segLen As Double = Point3.distanceBetween(_points(i), _points(i + 1))
            ' Segments of near-zero length are skipped, so no direction is ever taken from a
            ' degenerate segment.
            If DoubleHelper.DoubleEquals(segLen, 0.0, 0.000001) Then
                Continue For
            End If

            ' The test is strict, so a d equal to segLen lands on the end of this segment rather
            ' than moving on to the next.
            If segLen < d Then
                d = d - segLen
                Continue For
            End If

            Dim deltaV As Vector3 = (_points(i + 1) - _points(i)).norm
            Return points(i) + d * deltaV
        Next

        ' Reached only when every remaining segment is degenerate or rounding leaves d above the
        ' last segment's length.
        Return _points(points.Count - 1)
    End Function

    Public Function getProjectedComponent(pt As Point3) As Double
        If pt Is Nothing OrElse (Me.GetSegments().Count() < 1) Then
            Return Double.NaN
        End If

        Dim smallestDist As Double = Double.PositiveInfinity
        Dim closestSegment As LineSegment = Nothing

        ' The comparison is strict, so on a tie the earlier segment wins.
        For Each seg As LineSegment In Me.GetSegments
            Dim d As Double = LineSegment.distance(seg, pt)
            If d < smallestDist Then
                smallestDist = d
                closestSegment = seg
            End If
        Next

        If closestSegment IsNot Nothing Then
            Dim accumulatedLength As Double = 0.0

            For Each seg As LineSegment In Me.GetSegments()
                ' The closest segment is found again by its endpoints to add up the lengths before
                ' it; if two segments have the same endpoints, the first one matches.
                Dim sameSegment As Boolean = Equals(seg.Point, closestSegment.Point) AndAlso Equals(seg.SecondPoint, closestSegment.SecondPoint)

                If sameSegment = True Then
                    ' The distance along the path to the projection is divided by the total length
                    ' to give a t value.
                    Return (accumulatedLength + closestSegment.getProjectionComponentOf(pt)) / Me.length
                End If
                accumulatedLength = accumulatedLength + seg.Length
            Next
        End If

        Return Double.NaN
    End Function

    Public Function getSegmentAt(ByVal t As Double) As LineSegment
        If t < 0.0 Or t > 1.0 Then
            Throw New ArgumentException(String.Format("the parameter [{0}] is not between 0.0 and 1.0 inclusively", t.ToString()))
        End If

        ' Same walk as getPointAt, but the segment holding the distance is returned instead of a
        ' point.
        Dim _d As Double = t * _length
        'the length at which t lies

        For i As Integer = 0 To points.Count - 2
            Dim segLen As Double = Point3.distanceBetween(_points(i), _points(i + 1))
            If DoubleHelper.DoubleEquals(segLen, 0.0, 0.000001) Then
                Continue For
            End If

            If segLen < _d Then
                _d = _d - segLen
                Continue For
            End If

            Return New LineSegment(points(i), points(i + 1))
        Next

        'return the last segment
        Dim seg = New LineSegment(points(points.Count - 2), points(points.Count - 1))
        Return seg
    End Function

    Public Function selfIntersects() As Boolean
        If (Me.points.Count < 2) Then
            Return False
        End If

        Dim segs As New List(Of LineSegment)

        For i As Integer = 0 To Me.points.Count - 2
            segs.Add(New LineSegment(Me.points(i), Me.points(i + 1)))
        Next i

        Dim start_idx As Integer
        Dim lastSegIdx As Integer

        For i As Integer = 0 To segs.Count - 2
            ' Starting at i + 2 skips the next segment, which always shares a vertex with segment
            ' i. With four segments, only the pairs (0,2), (0,3) and (1,3) are tested.
            start_idx = i + 2
            lastSegIdx = segs.Count - 1

            For j As Integer = start_idx To lastSegIdx
                If segs(i).intersects(segs(j)) Then
                    Return True
                End If
            Next j
        Next i

        Return False
    End Function


    Public Function GetSegments() As IEnumerable(Of LineSegment)
        ' Holds one segment per pair of neighbouring vertices, so n points give n-1 segments.
        Dim segs(_points.Count - 2) As LineSegment

        For i As Integer = 0 To _points.Count - 2
            segs(i) = New LineSegment(_points(i), _points(i + 1))
        Next

        Return segs
    End Function

    ''' <summary>
    ''' Calculates the minimum distance from the point to the path
    ''' </summary>
    ''' <param name="point"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DistanceTo(ByVal point As Point3) As Double
        Dim minDistance As Double

        minDistance = Double.PositiveInfinity

        For Each seg As LineSegment In GetSegments()
            ' Taking the minimum over all segments gives the distance to the nearest part of the
            ' path.
            minDistance = System.Math.Min(LineSegment.distance(seg, point), minDistance)
        Next
        Return minDistance
    End Function

    Public Function intersectionParameter(ByVal plane As Plane3) As Double
        If plane Is Nothing Then
            Return Double.NaN
        End If

        ' Calculate the parametric values based on the plane normal function

        Dim v = plane.normal
        Dim D = plane.d

        ' R is the signed plane value of a vertex, and its sign tells which side of the plane the
        ' vertex lies on.
        Dim R = _points(0).dotProduct(v) + D
        ' A first vertex on the plane gives t = 0 straight away.
        If (System.Math.Abs(R) < Tolerance) Then
            Return 0.0
        End If

        Dim exniei_signo_r0 = R < 0.0
        'Buscar en que segmento se interesectan la polilinea con el plano
        For i = 1 To points.Count - 1

            R = _points(i).dotProduct(v) + D
            ' A vertex with R exactly 0 counts as non-negative, so the search stops at the first
            ' vertex whose side differs from the first vertex's side.
            If ((R < 0.0) = exniei_signo_r0) Then
                'No se interseptan
            Else
                'Si se interseptan por lo tanto buscar la distancia de interseccion
                Dim inder = Intersections.LineIntersectionPoint(plane, New Line(_points(i - 1), _points(i)))
                Dim dist As Double = 0
                While True
                    i -= 1
                    dist += Point3.distanceBetween(inder, _points(i))
                    inder = _points(i)
                    If (i = 0) Then
                        ' A distance within 1e-5 of the full length is returned as exactly 1.
                        If (System.Math.Abs(dist - _length) < 0.00001) Then
                            Return 1
                        Else
                            Return dist / _length
                        End If
                    End If
                End While
            End If
        Next

        ' No side change was found, but a last vertex on the plane still counts as a crossing at t
        ' = 1.
        If (System.Math.Abs(R) < Tolerance) Then
            Return 1
        End If

        Return Double.NaN
    End Function

    ''' <summary>
    ''' Calculates the intersectionPoint intersecting the plane 
    ''' </summary>
    ''' <param name="plane"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function intersectionPoint(ByVal plane As Plane3) As Point3
        Dim t As Double = intersectionParameter(plane)

        ' A parameter within Tolerance of 0 or 1 is snapped to that end, so getPointAt returns the
        ' exact end vertex.
        If Double.IsNaN(t) = True Then
            Return Nothing
        ElseIf System.Math.Abs(t) <= Tolerance Then
            t = 0.0
        End If

        If System.Math.Abs(1.0 - t) <= Tolerance Then
            t = 1.0
        End If

        Return getPointAt(t)
    End Function

    Public Sub writeToStream(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
        Dim bw As BinaryWriter = New BinaryWriter(outputStream)

        ' The data is written as a point count and then each point's x, y and z in order; a path
        ' with no array writes a count of 0.
        Dim hasPoints As Boolean = (_points IsNot Nothing)

        If hasPoints Then
            bw.Write(_points.Count)
            For Each p As Point3 In _points
                bw.Write(p.x)
                bw.Write(p.y)
                bw.Write(p.z)
            Next
        Else
            bw.Write(0)
        End If

        ' The writer is flushed but not disposed, so the caller's stream stays open for later
        ' writes.
        bw.Flush()
    End Sub

    Public Function transform(ByVal transformation As Double(,)) As PiecewiseLinearPath3
        Dim pts() As Point3 = New Point3(_points.Count - 1) {}
        Dim ptc As Integer = _points.Count - 1

        For i As Integer = 0 To ptc
            ' Each vertex is transformed on its own, and the length is then recomputed because the
            ' transformation may change the distances between points.
            pts(i) = _points(i).transform(transformation)
        Next

        Dim result As New PiecewiseLinearPath3

        result._points = pts
        result.CalculateLength()
        Return result
    End Function


    ''' <summary>
    ''' A segment counts as vertical only if its normalized direction equals Vector3.Up or
    ''' Vector3.Down by the vector equality operator.
    ''' </summary>
    Public Function ContainsVerticalSegments() As Boolean
        For Each seg As LineSegment In GetSegments()
            If (seg.Direction.norm() = Vector3.Up) Then
                Return True
            ElseIf (seg.Direction.norm() = Vector3.Down) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub CalculateLength()
        _length = 0
        For i As Integer = 0 To points.Count - 2
            _length += Point3.distanceBetween(_points(i), _points(i + 1))
        Next
    End Sub

#Region " IEquatable(Of PiecewiseLinearPath3) Members "

    Public Overloads Function Equals(ByVal other As PiecewiseLinearPath3) As Boolean Implements IEquatable(Of PiecewiseLinearPath3).Equals
        If other Is Nothing Then Return False
        If Me Is other Then Return True

        ' The cached lengths are compared first as a quick way to reject paths; the point-by-point
        ' check only runs when they are equal.
        Dim sizemismatch As Boolean = (_length <> other.length)
        If (sizemismatch) Then Return False

        If (_points.Count <> other.points.Count) Then Return False
        For i As Integer = 0 To _points.Count - 1
            If (Not _points(i).Equals(other.points(i))) Then
                Return False
            End If
        Next

        Return True
    End Function

#End Region

#Region " Object Overrides "

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If TypeOf obj IsNot PiecewiseLinearPath3 Then Return False
        Return Me.Equals(CType(obj, PiecewiseLinearPath3))
    End Function


    Public Overrides Function GetHashCode() As Integer
        Return iRing.Utilities.HashCodes.CreateHashCode()
    End Function

#End Region

    ' Calculates the intersection of the reference line with a plane.
    ' If the path itself does not intersect the plane, the first or the
    ' last segment, whichever has its end point nearest to the plane,
    ' is intersected with the plane instead.
    ' Returns Nothing when no valid intersection point is found.
    Public Shared Function FindIntersectionOfReferenceLineAndPlane(ByVal reference_line As PiecewiseLinearPath3, ByVal plane As Plane3) As Point3

        Dim p = reference_line.intersectionPoint(plane)
        If (p Is Nothing) Then
            Dim segs As IEnumerable(Of LineSegment) = reference_line.GetSegments()
            Dim ls_segs As Integer = segs.Count()
            If (ls_segs = 1) Then
                Dim first As LineSegment = segs.First()
                p = Intersections.LineIntersectionPoint(plane, first)
            Else
                Dim first As LineSegment = segs.First()
                Dim last As LineSegment = segs.Last()
                ' When the path does not cross the plane, the end segment whose outer point is
                ' nearer the plane is used; on a tie the last segment is chosen.
                Dim dist_start As Double = plane.distanceTo(first.Point)
                Dim dist_end As Double = plane.distanceTo(last.SecondPoint)
                If (dist_start < dist_end) Then
                    p = Intersections.LineIntersectionPoint(plane, first)
                Else
                    p = Intersections.LineIntersectionPoint(plane, last)
                End If
            End If
        End If

        ' NaN coordinates from the fallback intersection are treated as no intersection.
        If (Double.IsNaN(p.x) OrElse Double.IsNaN(p.y) OrElse Double.IsNaN(p.z)) Then
            Return Nothing
        End If
        Return p
    End Function

#Region " Path3 save object "
    ' DataSaveClass is a simple data class (DTO) that represents
    '    the data that needs to be serialized.
    Partial Public Class DataSaveClass
        Property points As List(Of ZaltaLor.Serialization.Point3DP)
        Property ImportedColor As Color

        Public Sub New()
        End Sub

        Public Sub New(path As PiecewiseLinearPath3)
            ' Each vertex is turned into a serialization package in path order, and the color is
            ' copied as it is.
            points = path.points.Select(Function(p) ZaltaLor.Serialization.Point3DP.GetDataPackage(p)).ToList()
            ImportedColor = path.ImportedColor
        End Sub

        Public Shared Function LoadToPiecewiseLinearPath3(ByVal data As DataSaveClass) As PiecewiseLinearPath3

            If (data Is Nothing) Then
                Return Nothing
            End If
            Dim points_aux As New List(Of Point3)
            ' A null or empty point list leaves points_aux empty, and any list with fewer than two
            ' points makes the constructor below throw.
            If (data.points IsNot Nothing) AndAlso (data.points.Count > 0) Then
                For Each p In data.points
                    points_aux.Add(ZaltaLor.Serialization.Point3DP.LoadFromDataPackage(p))
                Next
            End If
            Return New PiecewiseLinearPath3(points_aux) With {.ImportedColor = data.ImportedColor}
        End Function

    End Class

    Public Function GetDataSaveObject() As DataSaveClass
        Return New DataSaveClass(Me)
    End Function

    Public Shared Function LoadFromSaveObject(ByVal data As DataSaveClass) As PiecewiseLinearPath3
        Return DataSaveClass.LoadToPiecewiseLinearPath3(data)
    End Function
#End Region

End Class
End Namespace
