' An immutable two-dimensional vector with arithmetic operators, dot product, length,
' normalisation and angle helpers. The = and <> operators treat components that differ by no more
' than Epsilon as equal, while Equals and GetHashCode compare exactly, so two vectors can be = yet
' not Equals.
Imports iRing.Utilities

Namespace Common.Math.Geometry
    Public Class Vector2
        ' Represents an x,y vector in R^2
        Public Const Epsilon As Double = 0.00000000001
        Public ReadOnly Property x As Double
        Public ReadOnly Property y As Double

        Public Sub New(x As Double, y As Double)
            Me.x = x
            Me.y = y
        End Sub

        Public Shared Operator -(v1 As Vector2, v2 As Vector2) As Vector2
            If v1 Is Nothing Then Throw New ArgumentNullException(NameOf(v1))
            If v2 Is Nothing Then Throw New ArgumentNullException(NameOf(v2))
            Return New Vector2(v1.x - v2.x, v1.y - v2.y)
        End Operator

        Public Shared Operator +(v1 As Vector2, v2 As Vector2) As Vector2
            If v1 Is Nothing Then Throw New ArgumentNullException(NameOf(v1))
            If v2 Is Nothing Then Throw New ArgumentNullException(NameOf(v2))
            Return New Vector2(v1.x + v2.x, v1.y + v2.y)
        End Operator


        ' scalar multiplication
        Public Shared Operator *(s As Double, v As Vector2) As Vector2
            ' Unlike + and -, a Nothing vector here gives Nothing instead of an exception.
            If v Is Nothing Then Return Nothing
            Return New Vector2(s * v.x, s * v.y)
        End Operator

        'Overload the equality operator
        Public Shared Operator =(v1 As Vector2, v2 As Vector2) As Boolean

            ' The reference check also makes two Nothing operands equal. Otherwise each component
            ' may differ by at most Epsilon, so (1, 2) and (1 + 5E-12, 2) compare equal.
            If v1 Is v2 Then
                Return True
            End If

            If (System.Math.Abs(v1.x - v2.x) > Epsilon) Then
                Return False
            End If

            If Not (System.Math.Abs(v1.y - v2.y) > Epsilon) Then
                Return True
            End If

            Return False

        End Operator

        'Overload the not-equal operator
        Public Shared Operator <>(v1 As Vector2, v2 As Vector2) As Boolean

            If v1 Is v2 Then
                Return False
            End If

            If (System.Math.Abs(v1.x - v2.x) > Epsilon) Then
                Return True
            End If

            If (System.Math.Abs(v1.y - v2.y) > Epsilon) Then
                Return True
            End If

            Return False

        End Operator

        Public Function dotProduct(other As Vector2) As Double
            Return Vector2.dotProduct(Me, other)
        End Function

        Public Function toDoubles() As Double()
            Return New Double() {x, y}
        End Function

        Public Function magnitude() As Double
            Return System.Math.Sqrt(x * x + y * y)
        End Function

        Public Function norm() As Vector2
            Dim mag As Double = Me.magnitude()
            ' For a zero-length vector both divisions are 0 / 0, giving NaN components.
            Return New Vector2(Me.x / mag, Me.y / mag)
        End Function


        Public Function azimuth() As Double
            Dim v As Vector2 = Me.norm()
            ' Measures clockwise from the +y axis: (0, 1) gives 0, (1, 0) gives π/2, (0, -1) gives
            ' π and (-1, 0) gives 3π/2.
            Return System.Math.Atan2(-v.x, -v.y) + System.Math.PI
        End Function

        Public Function Angle() As Double
            ' Measures counterclockwise from the +x axis, in the range -π to π.
            Return System.Math.Atan2(y, x)
        End Function

        Public Shared Function angleBetween(v1 As Vector2, v2 As Vector2) As Double
            Dim tmp As Double = Vector2.dotProduct(v1, v2) / (v1.magnitude() * v2.magnitude())
            ' Rounding can push the cosine slightly past ±1, where Acos would return NaN. Clamping
            ' keeps the result between 0 and π; for example, (1, 0) and (0, 1) give π/2.
            tmp = Ranges.Clamp(-1.0, 1.0, tmp)
            Return System.Math.Acos(tmp)
        End Function

        Public Shared Function dotProduct(v1 As Vector2, v2 As Vector2) As Double
            Return v1.x * v2.x + v1.y * v2.y
        End Function


        Private Shared zeroVector As Vector2
        Public Shared ReadOnly Property Zero() As Vector2
            Get
                ' The vector is created on first use and then shared; sharing one instance works
                ' because its components cannot change.
                If zeroVector Is Nothing Then
                    zeroVector = New Vector2(0, 0)
                End If
                Return Vector2.zeroVector
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean

            ' Nothing fails the TypeOf test, so it is never equal to a vector.
            Dim objIsNotAVector2 As Boolean = TypeOf (obj) IsNot Vector2
            If objIsNotAVector2 Then
                Return False
            End If

            Dim v As Vector2 = DirectCast(obj, Vector2)
            ' The comparison is exact, matching the hash built from the same two values.
            If Me.x <> v.x OrElse Me.y <> v.y Then
                Return False
            End If

            Return True

        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCodes.CreateHashCode(Me.x, Me.y)
        End Function
    End Class
End Namespace
