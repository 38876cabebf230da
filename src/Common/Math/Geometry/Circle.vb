' Models a circle with a center point and radius, raising PropertyChanged only when a setter
' actually changes a value. Circles compare by value, and points on the circumference are computed
' by angle, either singly or sampled across an angle range.
Imports System.ComponentModel

Namespace Common.Math.Geometry
Public Class Circle
    Implements INotifyPropertyChanged
    Public Const PI_CENTER_POINT As String = "CenterPoint"

    Public Const PI_RADIUS As String = "Radius"


    Private _centerPoint As Point2

    Private _radius As Double

    Public Sub New(centerPoint As Point2, radius As Double)
        _centerPoint = centerPoint
        _radius = radius
    End Sub

    Public Property CenterPoint() As Point2
        Get
            Return _centerPoint
        End Get

        Set
            ' Assigning an equal point is ignored, so listeners are not notified of no-op
            ' assignments.
            If _centerPoint = Value Then Exit Property
            _centerPoint = Value
            OnPropertyChanged(NameOf(CenterPoint))
        End Set
    End Property

    ''' <summary>
    ''' 鍗婂緞
    ''' </summary>
    Public Property Radius() As Double
        Get
            Return _radius
        End Get

        Set
            ' Differences below 0.0001 are ignored: with radius 2, assigning 2.00005 keeps 2 and
            ' raises no event.
            If System.Math.Abs(_radius - Value) < 0.0001 Then Exit Property
            _radius = Value
            OnPropertyChanged(NameOf(Radius))
        End Set
    End Property

    Public Shared Overloads Function Equals(a As Circle, b As Circle) As Boolean
        ' Both Nothing gives True and exactly one Nothing gives False; otherwise the instance
        ' comparison decides.
        If a Is Nothing OrElse b Is Nothing Then
            Return (If(a Is Nothing AndAlso b Is Nothing, True, False))
        Else
            If (a Is b) Then Return True
            Return (a.Equals(b))
        End If
    End Function

    Public Overloads Function Equals(other As Circle) As Boolean
        If other Is Me Then Return (True)
        If other Is Nothing Then Return (False)
        ' Compares the radius exactly, with no tolerance.
        If (other.Radius <> Radius) Then Return (False)
        If (other.CenterPoint <> CenterPoint) Then Return (False)
        Return True
    End Function

    Public Function getPoint(radians As Double) As Point2
        ' Uses center + radius·(cos θ, sin θ), so 0 radians gives (x + r, y).
        Return (New Point2(Me.CenterPoint.x + Me.Radius * System.Math.Cos(radians), (Me.CenterPoint.y + (Me.Radius * System.Math.Sin(radians)))))
    End Function

    Public Function getPoints(start_radians As Double, end_radians As Double, number_of_points As Double) As List(Of System.Drawing.PointF)
        Dim list_of_points As New List(Of System.Drawing.PointF)
        Dim _start_radians = start_radians
        Dim _end_radians = end_radians
        ' For start 0, end 1 and 4 points, the step is 0.25, giving angles 0, 0.25, 0.5, 0.75 and
        ' 1. That is five points when the end is reached exactly.
        Dim _increment = (end_radians - start_radians) / number_of_points
        For angle = _start_radians To _end_radians Step _increment
            list_of_points.Add(Me.getPoint(angle))
        Next
        Return (list_of_points)
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(ByVal property_identifier As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(property_identifier))
    End Sub
End Class
End Namespace
