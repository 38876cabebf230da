Imports iRing.Utilities
Imports System.Collections.ObjectModel
Namespace Common.Math.Geometry
''' <summary>
''' Represents a series of points connected by straight line segments.
''' </summary>
''' <remarks>
''' Widely used to represent all 2D and 3D line geometry primitives that are not curved.
''' </remarks>
Public Class Polyline
    Private _Points As List(Of Point3)
    Private _Segments As List(Of LineSegment)

    Private _Length As Double
    Private _Direction As Vector3

    Public Sub New(points As List(Of Point3))
        If points Is Nothing Then
            Throw New ArgumentException("At least one point is required.", "points")
        End If
        ' The caller's list is copied, so later changes to it do not reach this polyline's
        ' Length, Segments or Direction. A one-point copy gets that same Point3
        ' instance added a second time, and an empty list stays empty.
        _Points = New List(Of Point3)(points)
        'an open line segment needs at least two points.
        If _Points.Count = 1 Then _Points.Add(_Points(0))
        ' This must run after the list is final, because the helpers read the points back through
        ' Me.
        calculateProperties()
    End Sub

    ''' <summary>
    ''' Returns a copy of the points that make up the polyline.
    ''' </summary>
    Public ReadOnly Property Points As ReadOnlyCollection(Of Point3)
        Get
            If _Points Is Nothing Then Return Nothing
            ' The wrapper is a read-only view over the live list, so a later SetPointAtIndex shows
            ' through it.
            Return New ReadOnlyCollection(Of Point3)(_Points)
        End Get
    End Property

    Public ReadOnly Property Segments As ReadOnlyCollection(Of LineSegment)
        Get
            If _Segments Is Nothing Then Return Nothing
            Return New ReadOnlyCollection(Of LineSegment)(_Segments)
        End Get
    End Property

    ''' <summary>
    ''' Called when an operation that changes any member of the polyline has occurred.
    ''' </summary>
    Private Sub calculateProperties()
        _Segments = PolylineExtensions.GetLineSegments(Me)
        _Length = PolylineExtensions.CalculateLength(Me)
        _Direction = PolylineExtensions.GetApproximateDirection(Me)
    End Sub

    ''' <summary>
    ''' The length of the line represented by the Polyline
    ''' </summary>
    Public ReadOnly Property Length As Double
        Get
            Return _Length
        End Get
    End Property

    ''' <param name="segmentValue">The distance between points</param>
    ''' <param name="offsetStart">The distance from the start to place the first point</param>
    ''' <param name="offsetEnd">The distance from the end to place the last point</param>
    Public Function DiscretizeLineIntoPoints(segmentValue As Double, offsetStart As Double, offsetEnd As Double) As List(Of Point3)
        Dim PointList As New List(Of Point3)
        Dim dblPosition As Double

        ' Spacing counts from the first placed point. With Length 10 and segmentValue 3, zero
        ' offsets give 0, 3, 6, 9, 10, while offsetStart 1 and offsetEnd 2 give 1, 4, 7, 8. The
        ' last gap can be shorter than segmentValue, and segmentValue must be above zero for the
        ' loop to end.
        dblPosition = segmentValue
        'Add point at offset from the start of the pline direction Line.
        If offsetStart > 0 Then
            PointList.Add(PolylineExtensions.GetPointOnPolyline(Me, offsetStart))
            dblPosition += offsetStart
        Else
            ' A zero or negative offsetStart is treated as no offset.
            PointList.Add(Points.First)
        End If
        'Generate points Along polyline separated by segment valued. 
        Do While (dblPosition < Length - offsetEnd)
            PointList.Add(PolylineExtensions.GetPointOnPolyline(Me, dblPosition))
            dblPosition += segmentValue
        Loop

        If offsetEnd > 0.0 Then
            PointList.Add(PolylineExtensions.GetPointOnPolyline(Me, Me.Length - offsetEnd))
        Else
            'Ensure last point added. 
            PointList.Add(Points.Last)
        End If

        Return PointList

    End Function

    ''' <summary>
    ''' The direction of the polyline (Approximate overall direction)
    ''' </summary>
    Public ReadOnly Property Direction As Vector3
        Get
            Return _Direction
        End Get
    End Property

    ''' <summary>
    ''' Sets the point at the specified index to the specified point
    ''' </summary>
    ''' <remarks>This also recalculates the cached values.</remarks>
    ''' <returns>Returns True if successful.</returns>
    Public Function SetPointAtIndex(index As Integer, point As Point3) As Boolean

        'only check up to where needed
        If index >= _Points.Count OrElse index < 0 Then Return False

        ' An out-of-range index has already returned False with nothing changed. Cached values are
        ' refreshed on every successful set.
        _Points(index) = point.Clone()
        calculateProperties()
        Return True
    End Function

    ''' <summary>
    ''' Returns true if the objects are the same instance or have all their public properties equal
    ''' </summary>
    ''' <param name="obj1"></param>
    ''' <param name="obj2"></param>
    Public Overloads Shared Function Equals(obj1 As Object, obj2 As Object) As Boolean

        ' Null is never equal, even to null. The same instance still goes through the
        ' point-by-point comparison.
        If obj1 Is Nothing OrElse obj2 Is Nothing Then Return False
        Dim poly1 As Polyline = TryCast(obj1, Polyline)
        If poly1 Is Nothing Then Return False
        Dim poly2 As Polyline = TryCast(obj2, Polyline)
        If poly2 Is Nothing Then Return False
        If (poly1._Points Is Nothing) <> (poly2._Points Is Nothing) Then Return False
        If poly1._Points Is Nothing Then Return True

        If poly1._Points.Count <> poly2._Points.Count Then Return False
        For i As Integer = 0 To poly1._Points.Count - 1
            ' Points are compared in order with Point3's <> operator, so the same points in
            ' reverse order are unequal.
            If poly1._Points(i) <> poly2._Points(i) Then Return False
        Next
        Return True

    End Function

    ''' <summary>
    ''' Returns true if the objects are the same instance or have all their public properties equal
    ''' </summary>
    ''' <param name="obj1"></param>
    Public Overloads Overrides Function Equals(obj1 As Object) As Boolean
        Return Equals(Me, obj1)
    End Function

    ''' <summary>
    ''' Returns a hash code for the object.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return HashCodes.CreateHashCode(Me._Points)
    End Function

End Class
End Namespace
