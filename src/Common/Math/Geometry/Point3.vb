Imports iRing.Utilities

Namespace Common.Math.Geometry

    ''' <summary>
    ''' Represents an immutable 3D point
    ''' </summary>
    Public Class Point3

        ''' <summary>
        ''' Maximum precision at which two <see cref="Point3"/>s are considered equal
        ''' </summary>
        Public Const Epsilon As Double = 0.00000000001 ' m

        Private ReadOnly _x, _y, _z As Double
        Private Shared _origin As Point3

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x
            _y = y
            _z = z
        End Sub

        ''' <summary>
        ''' Takes the coordinates in the order x, y, z, as toDoubles gives them.
        ''' </summary>
        Public Sub New(coordinates As Double())
            Me.New(coordinates(0), coordinates(1), coordinates(2))
        End Sub

        Public ReadOnly Property x As Double
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property y As Double
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property z As Double
            Get
                Return _z
            End Get
        End Property

        ''' <summary>
        ''' Represents the point at World origin
        ''' </summary>
        Public Shared ReadOnly Property Origin As Point3
            Get
                If _origin Is Nothing Then _origin = New Point3(0, 0, 0)
                Return _origin
            End Get
        End Property

        Public Shared Function distanceBetween(p1 As Point3, p2 As Point3) As Double
            Return p1.distanceTo(p2)
        End Function

        Public Shared Function midpoint(p1 As Point3, p2 As Point3) As Point3
            Return Point3Factory.CreateMidPoint(p1, p2)
        End Function

        ''' <summary>
        ''' The vector from p2 to p1; the Nothing rules are those of <see cref="Point3Extensions.Minus(Point3, Point3)"/>
        ''' </summary>
        Public Shared Operator -(p1 As Point3, p2 As Point3) As Vector3
            Return p1.Minus(p2)
        End Operator

        Public Shared Operator -(p As Point3, v As Vector3) As Point3
            Return p.Minus(v)
        End Operator

        Public Shared Operator +(p As Point3, v As Vector3) As Point3
            Return p.Plus(v)
        End Operator

        ''' <summary>
        ''' Each coordinate is compared with the absolute tolerance Epsilon; two Nothing points are
        ''' equal. Equals compares exactly, as GetHashCode does.
        ''' </summary>
        Public Shared Operator =(p1 As Point3, p2 As Point3) As Boolean
            If ReferenceEquals(p1, p2) Then Return True
            If (p1 Is Nothing) Xor (p2 Is Nothing) Then Return False
            Return p1.EqualValue(p2)
        End Operator

        Public Shared Operator <>(p1 As Point3, p2 As Point3) As Boolean
            Return Not p1 = p2
        End Operator

        ''' <summary>
        ''' The position vector of the point.
        ''' </summary>
        Public Shared Widening Operator CType(p As Point3) As Vector3
            If p Is Nothing Then Return Nothing
            Return New Vector3(p._x, p._y, p._z)
        End Operator

        ''' <summary>
        ''' The point a position vector leads to. Narrowing, so that a Point3 stays the better match
        ''' where both kinds would do.
        ''' </summary>
        Public Shared Narrowing Operator CType(v As Vector3) As Point3
            If v Is Nothing Then Return Nothing
            Return New Point3(v.x, v.y, v.z)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim p As Point3 = TryCast(obj, Point3)
            If p Is Nothing Then Return False
            Return _x = p._x AndAlso _y = p._y AndAlso _z = p._z
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCodes.CreateHashCode(_x, _y, _z)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("X: {0}, Y: {1}, Z: {2}", _x, _y, _z)
        End Function

    End Class

End Namespace
