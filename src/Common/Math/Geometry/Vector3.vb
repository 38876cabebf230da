' An immutable 3D vector of doubles with arithmetic, dot and cross products, axis rotation, and
' conversion between vectors and angle pairs, where azimuth zero points along +y (North) and +z is
' Up. The = and <> operators compare each component within Epsilon, while Equals and GetHashCode
' use exact values. Named unit vectors are created on first access and then cached. The nested
' DataSaveClass is a mutable, serializer-friendly copy of the three components; GetDataSaveObject
' and LoadFromSaveObject convert in each direction. Both classes run LicenseManager.Validate in
' their shared constructors, so the first use of either type fails if validation throws.
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math
Imports System.ComponentModel
Imports iRing.Utilities

Namespace Common.Math.Geometry
<LicenseProvider(GetType(ZaltaLorLicenseProvider))> _
Partial Public Class Vector3
    ''' <summary>
    ''' Absolute per-component tolerance used by = , &lt;&gt; and SignedAngle; it is not scaled by
    ''' the vector's magnitude.
    ''' </summary>
    Public Const Epsilon As Double = 0.00000000001
    ''' <summary>
    ''' Assigned only in the constructor, so instances cannot change after creation; this is what
    ''' lets the cached direction vectors be shared.
    ''' </summary>
    Private ReadOnly _x, _y, _z As Double

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        _x = x
        _y = y
        _z = z
    End Sub

    Shared Sub New()
        ' Runs once, before the type is first used; a LicenseException thrown here reaches callers
        ' wrapped in a TypeInitializationException.
        LicenseManager.Validate(GetType(Vector3))
    End Sub

    ''' <summary>
    ''' Builds a unit vector from an azimuth and a dump, both in radians. Example: azimuth pi/2 and
    ''' dump 0 give (1, 0, 0), which is East. For dump in [-pi/2, pi/2], azimuth() and dump()
    ''' recover the inputs.
    ''' </summary>
    Public Shared Function CreateNormalVector(ByVal azimuth As Double, ByVal dump As Double) As Vector3
        Dim nx, ny, nz As Double

        Dim dumpNew As Double = -dump 'Um 10.04.2009 sonst wird y-Richtung falsch berechnet

        ' Cosine is even, so the negation changes only nz, which works out to sin(dump); a
        ' positive dump therefore points up, matching dump().
        nx = System.Math.Cos(dumpNew) * System.Math.Sin(azimuth)
        ny = System.Math.Cos(dumpNew) * System.Math.Cos(azimuth)
        nz = -System.Math.Sin(dumpNew)

        Return New Vector3(nx, ny, nz)
    End Function

    Public ReadOnly Property x() As Double
        Get
            Return _x
        End Get
    End Property

    Public ReadOnly Property y() As Double
        Get
            Return _y
        End Get
    End Property

    Public ReadOnly Property z() As Double
        Get
            Return _z
        End Get
    End Property

    ''' <summary>
    ''' Throws on a Nothing operand, unlike the scalar * operator, which returns Nothing.
    ''' </summary>
    Public Shared Operator -(ByVal v1 As Vector3, ByVal v2 As Vector3) As Vector3
        If v1 Is Nothing Then Throw New ArgumentNullException("v1")
        If v2 Is Nothing Then Throw New ArgumentNullException("v2")
        Return New Vector3(v1.x - v2.x, v1.y - v2.y, v1.z - v2.z)
    End Operator

    Public Shared Operator +(ByVal v1 As Vector3, ByVal v2 As Vector3) As Vector3
        If v1 Is Nothing Then Throw New ArgumentNullException("v1")
        If v2 Is Nothing Then Throw New ArgumentNullException("v2")
        Return New Vector3(v1.x + v2.x, v1.y + v2.y, v1.z + v2.z)
    End Operator

    Public Shared Operator *(ByVal s As Double, ByVal v As Vector3) As Vector3
        ' Passes Nothing through instead of throwing.
        If v Is Nothing Then Return Nothing
        Return New Vector3(s * v.x, s * v.y, s * v.z)
    End Operator

    Public Shared Operator =(ByVal v1 As Vector3, ByVal v2 As Vector3) As Boolean

        ' Two Nothing operands fall through to the reference check below and compare equal.
        If (v1 Is Nothing) Xor (v2 Is Nothing) Then Return False

        If v1 Is v2 Then Return True

        ' Written as Not (<= Epsilon) so that a NaN component makes the result False. The
        ' tolerance also means this comparison is not transitive.
        If Not (System.Math.Abs(v1.x - v2.x) <= Epsilon) Then Return False
        If Not (System.Math.Abs(v1.y - v2.y) <= Epsilon) Then Return False
        If Not (System.Math.Abs(v1.z - v2.z) <= Epsilon) Then Return False

        Return True
    End Operator

    Public Shared Operator <>(ByVal v1 As Vector3, ByVal v2 As Vector3) As Boolean

        ' Mirrors =, so a NaN component makes two distinct instances unequal.
        If v1 Is v2 Then Return False
        If v1 Is Nothing AndAlso v2 Is Nothing Then Return False

        If v1 Is Nothing OrElse v2 Is Nothing Then Return True

        Dim _ne As Boolean = Not (System.Math.Abs(v1.x - v2.x) <= Epsilon)
        If _ne Then Return True
        If Not (System.Math.Abs(v1.y - v2.y) <= Epsilon) Then Return True
        If Not (System.Math.Abs(v1.z - v2.z) <= Epsilon) Then Return True
        Return False
    End Operator

    ''' <summary>
    ''' Component-wise negation; the result points the opposite way with the same length.
    ''' </summary>
    Public Function Inverse() As Vector3
        Return New Vector3(-x, -y, -z)
    End Function

    Public Function dotProduct(ByVal other As Vector3) As Double
        Return Vector3.dotProduct(Me, other)
    End Function

    Public Function crossProduct(ByVal other As Vector3) As Vector3
        Return Vector3.cross(Me, other)
    End Function

    Public Function toDoubles() As Double()
        Return New Double() {x, y, z}
    End Function

    Public Function magnitude() As Double
        Return System.Math.Sqrt(x * x + y * y + z * z)
    End Function

    ''' <summary>
    ''' A zero vector gives 0/0, so every component becomes NaN; isValid reports this.
    ''' </summary>
    Public Function norm() As Vector3
        Dim m As Double = magnitude()
        Return New Vector3(x / m, y / m, z / m)
    End Function

    ''' <summary>
    ''' Measures clockwise from North. Traced examples: East (1,0,0) gives Atan2(-1, -0) + pi =
    ''' pi/2, South gives pi, and West gives 3pi/2. Only x and y decide the angle; z changes it only
    ''' through normalization.
    ''' </summary>
    Public Function azimuth() As Double
        Dim n As Vector3 = Me.norm
        ' Adjustment to Azimuth to get zero to North (aligning with Y+) instead of usual zero to East (aligning with X+)
        Return System.Math.Atan2(-n.x, -n.y) + System.Math.PI
    End Function

    Public Function dump() As Double
        Dim n As Vector3 = Me.norm
        ' The result lies in [-pi/2, pi/2] and is positive when the vector points above the xy
        ' plane.
        Return System.Math.Asin(n.z)
    End Function

    ''' <summary>
    ''' Applies Rodrigues' rotation formula: v is turned by theta radians about Me, following the
    ''' right-hand rule. The formula uses Me without normalizing it, so the result is a pure
    ''' rotation only when Me has unit length. Example: Up.Rotate(pi/2, East) gives North.
    ''' </summary>
    Public Function Rotate(ByVal theta As Double, ByVal v As Vector3) As Vector3
        ' Returns the same instance v, which works because vectors are immutable.
        If theta = 0 Then Return v
        Dim a As Double = Me.dotProduct(v)
        Return New Vector3(Me.x * a * (1 - System.Math.Cos(theta)) + v.x * System.Math.Cos(theta) + (-z * v.y + y * v.z) * System.Math.Sin(theta), _
                            y * a * (1 - System.Math.Cos(theta)) + v.y * System.Math.Cos(theta) + (z * v.x - x * v.z) * System.Math.Sin(theta), _
                          z * a * (1 - System.Math.Cos(theta)) + v.z * System.Math.Cos(theta) + (-y * v.x + x * v.y) * System.Math.Sin(theta))
    End Function

    ''' <summary>
    ''' Computes the standard v1 x v2. For example, East x North = Up, and swapping the operands
    ''' negates the result.
    ''' </summary>
    Public Shared Function cross(ByVal v1 As Vector3, ByVal v2 As Vector3) As Vector3
        ' Translated from openGL sources... do not alter double types.
        Return New Vector3(v1.y * v2.z - v2.y * v1.z, v2.x * v1.z - v1.x * v2.z, _
                             v1.x * v2.y - v2.x * v1.y)
    End Function

    Public Shared Function angleBetween(ByVal v1 As Vector3, ByVal v2 As Vector3) As Double
        Dim d As Double = Vector3.dotProduct(v1, v2) / (v1.magnitude() * v2.magnitude())
        ' Rounding can push the ratio slightly outside [-1, 1], where Acos would return NaN. The
        ' result lies in [0, pi].
        d = Ranges.Clamp(Of Double)(-1, 1, d)
        Return System.Math.Acos(d)
    End Function

    Public Shared Function dotProduct(ByVal v1 As Vector3, ByVal v2 As Vector3) As Double
        Return v1.x * v2.x + v1.y * v2.y + v1.z * v2.z
    End Function


    Public Shared ReadOnly Property Zero() As Vector3
        Get
            ' The Static local keeps one instance across calls; it is created on the first get and
            ' the same object is returned afterwards. The other direction properties follow the
            ' same pattern.
            Static _zero As Vector3
            If _zero Is Nothing Then
                _zero = New Vector3(0, 0, 0)
            End If
            Return _zero
        End Get
    End Property

    Public Shared ReadOnly Property Up() As Vector3
        Get
            Static _v As Vector3
            If _v Is Nothing Then
                _v = New Vector3(0, 0, 1)
            End If
            Return _v
        End Get
    End Property

    Public Shared ReadOnly Property Down() As Vector3
        Get
            Static _v As Vector3
            If _v Is Nothing Then
                _v = New Vector3(0, 0, -1)
            End If
            Return _v
        End Get
    End Property

    Public Shared ReadOnly Property North() As Vector3
        Get
            Static _v As Vector3
            If _v Is Nothing Then
                _v = New Vector3(0, 1, 0)
            End If
            Return _v
        End Get
    End Property


    Public Shared ReadOnly Property South() As Vector3
        Get
            Static _v As Vector3
            If _v Is Nothing Then
                _v = New Vector3(0, -1, 0)
            End If
            Return _v
        End Get
    End Property

    Public Shared ReadOnly Property East() As Vector3
        Get
            Static _v As Vector3
            If _v Is Nothing Then
                _v = New Vector3(1, 0, 0)
            End If
            Return _v
        End Get
    End Property

    Public Shared ReadOnly Property West() As Vector3
        Get
            Static _v As Vector3
            If _v Is Nothing Then
                _v = New Vector3(-1, 0, 0)
            End If
            Return _v
        End Get
    End Property

    ''' <summary>
    ''' Compares exactly, unlike the tolerant = operator. Nothing and non-Vector3 objects give
    ''' False, and because NaN = NaN is False, a vector containing NaN never Equals another.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim result As Boolean = True

        If Not TypeOf (obj) Is Vector3 Then
            result = False
        Else
            Dim other As Vector3 = DirectCast(obj, Vector3)

            If _x = other.x AndAlso _y = other.y AndAlso _z = other.z Then
                result = True
            Else
                result = False
            End If
        End If

        Return result
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the exact components, consistent with Equals. Vectors that are = within Epsilon
        ' can still hash differently.
        Return HashCodes.CreateHashCode(_x, _y, _z)
    End Function

    Public Function isValid() As Boolean
        ' Returns False if any component is NaN or infinite.
        If Double.IsNaN(x) OrElse Double.IsNaN(y) OrElse _
                    Double.IsNaN(z) OrElse Double.IsInfinity(x) OrElse _
                    Double.IsInfinity(y) OrElse Double.IsInfinity(z) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the angle from reference_vector to vector_to_measure in [0, 2pi], counted in the
    ''' rotational sense that plane_normal defines by the right-hand rule. Example: with reference
    ''' East and normal Up, North gives pi/2 and South gives 3pi/2.
    ''' </summary>
    Public Shared Function SignedAngle(ByVal reference_vector As Vector3, ByVal vector_to_measure As Vector3, ByVal plane_normal As Vector3) As Double
        If reference_vector Is Nothing Then Throw New ArgumentNullException("reference_vector")
        If vector_to_measure Is Nothing Then Throw New ArgumentNullException("vector_to_measure")
        If plane_normal Is Nothing Then Throw New ArgumentNullException("plane_normal")

        Dim Angle As Double = Vector3.angleBetween(reference_vector, vector_to_measure)
        ' Near 0 or pi the cross product is close to zero, so its norm would be NaN; these angles
        ' are returned unsigned.
        If (System.Math.Abs(Angle - System.Math.PI) <= Vector3.Epsilon) Then
            Return Angle
        ElseIf System.Math.Abs(Angle) <= Vector3.Epsilon Then
            Return Angle
        End If
        Dim perp_vec As Vector3 = Vector3.cross(reference_vector, vector_to_measure).norm()
        Dim Det As Double = Vector3.dotProduct(plane_normal, perp_vec)
        ' Math.Sign throws ArithmeticException for NaN. A Det of exactly 0 leaves the angle
        ' unchanged.
        If (System.Math.Sign(Det) < 0) Then
            Angle = (2 * System.Math.PI) - Angle
        End If
        Return Angle

    End Function

    ''' <summary>
    ''' Picks a vector with zero dot product against Me, and its length is not normalized. Example:
    ''' (1,2,3) gives (2,-1,0), and 2 - 2 + 0 = 0. The zero tests are exact, and a zero vector
    ''' returns a zero vector.
    ''' </summary>
    Public Function GetOrthogonalVector() As Vector3
        If x = 0 Then
            Return New Vector3(0, z * -1, y)
        End If

        If y = 0 Then
            Return New Vector3(z * -1, 0, x)
        End If

        Return New Vector3(y, x * -1, 0)
    End Function


    Public Shared Function MapDirectionStringToVector(ByVal direction As VectorDirection) As Vector3
        Dim result As Vector3

        Select Case direction
            Case VectorDirection.Up
                result = Vector3.Up
            Case VectorDirection.East
                result = Vector3.East
            Case VectorDirection.West
                result = Vector3.West
            Case VectorDirection.North
                result = Vector3.North
            Case VectorDirection.South
                result = Vector3.South
            Case Else
                ' Down and any value not listed map to Down.
                result = Vector3.Down
        End Select

        Return result
    End Function

    Public Function transform(ByVal transformation As Double(,)) As Vector3
        Return transform(Me, transformation)
    End Function

    ''' <summary>
    ''' Multiplies the matrix, indexed (row, column), by the column vector. Only indices 0 to 2 are
    ''' read, so a smaller array throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function transform(ByVal vector As Vector3, ByVal transformation As Double(,)) As Vector3
        Dim x1 As Double = vector.x * transformation(0, 0) + vector.y * transformation(0, 1) + vector.z * transformation(0, 2)
        Dim y1 As Double = vector.x * transformation(1, 0) + vector.y * transformation(1, 1) + vector.z * transformation(1, 2)
        Dim z1 As Double = vector.x * transformation(2, 0) + vector.y * transformation(2, 1) + vector.z * transformation(2, 2)

        Return New Vector3(x1, y1, z1)
    End Function


#Region " Data Save and Load Functions "

    Public Function GetDataSaveObject() As DataSaveClass
        ' Takes a snapshot of the components; later edits to the save object do not affect this
        ' vector.
        Dim data As New DataSaveClass(Me)
        Return data
    End Function

    Public Shared Function LoadFromSaveObject(ByVal data As DataSaveClass) As Vector3
        Return DataSaveClass.LoadFromSaveClass(data)
    End Function


    <LicenseProvider(GetType(ZaltaLorLicenseProvider))> _
    Partial Public Class DataSaveClass
        ''' <summary>
        ''' Settable properties, so a serializer can fill them through the parameterless
        ''' constructor.
        ''' </summary>
        Public Property x As Double
        Public Property y As Double
        Public Property z As Double

        Shared Sub New()
            ' Validated separately from Vector3, so first use of DataSaveClass can fail on its
            ' own.
            LicenseManager.Validate(GetType(DataSaveClass))
        End Sub

        Public Sub New() ' Parameterless ctor for XML-Deserialization.
        End Sub

        Public Sub New(ByVal v As Vector3)
            ' Copies the components; a Nothing v throws NullReferenceException.
            x = v.x
            y = v.y
            z = v.z
        End Sub

        Public Shared Function LoadFromSaveClass(ByVal data As DataSaveClass) As Vector3
            ' The values are copied without checks, so NaN or infinite values survive; isValid can
            ' detect them.
            Return New Vector3(data.x, data.y, data.z)
        End Function
    End Class

#End Region


End Class
End Namespace
