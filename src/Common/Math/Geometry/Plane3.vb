' Represents a plane by a normal vector and an offset d, so that a point p lies on it when
' normal·p + d = 0. The shared functions hold the geometry, and the instance members pass Me to
' them. Signed distance (normal·p + d) underlies side tests, projection and reflection. These
' formulas give true Euclidean results only when the normal has unit length, yet both constructors
' store the normal without rescaling it. Equality and containment use a fixed tolerance of
' PRECISION.
Imports iRing.Utilities

Namespace Common.Math.Geometry
Public Class Plane3

    '定义浮点数允许误差
    Private Const PRECISION As Double = 0.000001

    Public ReadOnly Property normal() As Vector3
        Get
            Return _normal
        End Get
    End Property
    ''' <summary>
    ''' Paired with _d to form the plane equation normal·p + _d = 0; both are ReadOnly, so a plane
    ''' never changes after construction and the transforming methods return new objects.
    ''' </summary>
    Protected ReadOnly _normal As Vector3

    Public ReadOnly Property d() As Double
        Get
            Return _d
        End Get
    End Property
    Protected ReadOnly _d As Double

    ''' <summary>
    ''' Always runs the parallel path of the shared overload.
    ''' </summary>
    Public Function testPoints(points As Point3()) As Boolean()
        Return Plane3.testPoints(points, _
                                Me, True)
    End Function

    Public Function reflect(point As Point3) As Point3
        Return Plane3.reflect(point, Me)
    End Function

    Public Function reflect(vector As Vector3) As Vector3
        Return Plane3.reflect(vector, Me)
    End Function

    Public Function reflect(line As Line) As Line
        Return Plane3.reflect(line, Me)
    End Function

    Public Function project(point As Point3) As Point3
        Return Plane3.projectPoint(point, Me)
    End Function

    Public Function project(vector As Vector3) As Vector3
        Return Plane3.projectVector(vector, Me)
    End Function

    Public Function signedDistanceTo(point As Point3) As Double
        Return Plane3.signedDistanceToPoint(point, Me)
    End Function

    Public Function distanceTo(point As Point3) As Double
        Return System.Math.Abs(Plane3.signedDistanceToPoint(point, Me))
    End Function

    Public Function reversed() As Plane3
        Return Plane3.reverse(Me)
    End Function

    Public Function arbitraryPoint() As Point3
        Return Plane3.getArbitraryPointOnPlane(Me)
    End Function

    ''' <summary>
    ''' Builds a 4x4 matrix from two angles taken from the normal plus an offset row. For example,
    ''' normal (0,-1,0) gives a = atan2(0,1) = 0 and b = 0, so the matrix is the identity except for
    ''' -c in row 2, and the plane y = d maps onto y = 0.
    ''' </summary>
    Public Overridable Function getXZTransform() As Double(,)
        Dim nx As Double = Me.normal.x
        Dim ny As Double = Me.normal.y
        Dim nz As Double = Me.normal.z

        Dim a As Double = System.Math.Atan2(nx, -ny)
        Dim b As Double = System.Math.Atan2(-nz, System.Math.Sqrt(System.Math.Pow(nx, 2) + System.Math.Pow(ny, 2)))
        ' The signed distance of the origin equals d.
        Dim c As Double = Me.signedDistanceTo(New Point3(0, 0, 0))

        Dim cosa As Double = System.Math.Cos(a)
        Dim sine As Double = System.Math.Sin(a)
        Dim cosb As Double = System.Math.Cos(b)
        Dim sineb As Double = System.Math.Sin(b)

        Return {{cosa, sine, 0, 0},
                {-cosb * sine, cosb * cosa, sineb, -c},
                {sineb * sine, -sineb * cosa, cosb, 0},
                {0, 0, 0, 1}}
    End Function

    Public Function IsParallelTo(plane As Plane3) As Boolean
        Return Plane3.Parallel(Me, plane)
    End Function

    ''' <summary>
    ''' A line lies in the plane when its anchor point is within PRECISION of the plane and its
    ''' direction is perpendicular to the normal. A Nothing line or part yields False rather than an
    ''' exception.
    ''' </summary>
    Public Function Contains(line As Line) As Boolean

        If line Is Nothing OrElse line.Point Is Nothing OrElse line.Direction Is Nothing Then
            Return False
        End If

        If Me.distanceTo(line.Point) > PRECISION Then
            Return False
        End If

        If System.Math.Abs(Me.normal.dotProduct(line.Direction)) > PRECISION Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' True when the signed distance is zero or more, so points exactly on the plane count as
    ''' facing it.
    ''' </summary>
    Public Shared Function testPoint(point As Point3, plane As Plane3) As Boolean
        Return (point.dotProduct(plane.normal) >= -plane.d)
    End Function

    ''' <summary>
    ''' Uses the strict test n·p + d &gt; 0, so, unlike testPoint, a point exactly on the plane
    ''' gives False.
    ''' </summary>
    Public Shared Function testPoints(points As Point3(), cutPlane As Plane3, _
                                      Optional ByVal canParallel As Boolean = True) As Boolean()
        Dim result As Boolean()
        ReDim result(points.Count - 1)
        Dim planeNormal As Vector3 = cutPlane.normal
        Dim planeD As Double = cutPlane.d
        If (canParallel) Then   '是否启用并行

            ' Uses about two thirds of the logical processors, rounded up. For example, 8
            ' processors give Ceiling(16/3) = 6.
            Dim coreNum As Int32 = Convert.ToInt32(System.Math.Ceiling((Environment.ProcessorCount * 2) / 3))
            Dim plOpt As New ParallelOptions() With {
                .MaxDegreeOfParallelism = coreNum
            }

            System.Threading.Tasks.Parallel.For(0, points.Count,
                         plOpt,
                         Sub(i)
                             ' Each iteration writes only its own index, so the shared result
                             ' array needs no locking.
                             result(i) = -points(i).dotProduct(planeNormal) < planeD
                         End Sub
                         )

        Else    '不并行
            For i As Integer = 0 To points.Count - 1
                result(i) = -points(i).dotProduct(planeNormal) < planeD
            Next
        End If
        Return result

    End Function

    Public Shared Function reflect(point As Point3, plane As Plane3) As Point3
        ' Moves the point twice its signed distance back along the normal. For example, with
        ' normal (0,0,1) and d = 0, (1,2,3) becomes (1,2,-3).
        Return point + (-2) * (point.dotProduct(plane.normal) + plane.d) * plane.normal
    End Function
    Public Shared Function reflect(vector As Vector3, plane As Plane3) As Vector3
        ' Directions are not translated, so d is left out.
        Return vector + (-2) * vector.dotProduct(plane.normal) * plane.normal
    End Function

    Public Shared Function reflect(line As Line, plane As Plane3) As Line
        Return New Line(plane.reflect(line.Point),
                        plane.reflect(line.Direction))
    End Function

    ''' <summary>
    ''' Drops the point onto the plane by subtracting its signed distance along the normal.
    ''' </summary>
    Public Shared Function projectPoint(point As Point3, plane As Plane3) As Point3
        Return point - Plane3.signedDistanceToPoint(point, plane) * plane.normal
    End Function
    Public Shared Function projectVector(vector As Vector3, plane As Plane3) As Vector3
        Return vector - vector.dotProduct(plane.normal) * plane.normal
    End Function
    Public Shared Function signedDistanceToPoint(point As Point3, plane As Plane3) As Double
        Return point.dotProduct(plane.normal) + plane.d
    End Function

    Public Shared Function reverse(plane As Plane3) As Plane3
        ' Negating both the normal and d keeps the same set of points but swaps which side counts
        ' as positive.
        Return New Plane3(-1 * plane.normal, -plane.d)
    End Function

    ''' <summary>
    ''' Returns -d·normal, the foot of the perpendicular from the origin. For example, normal
    ''' (0,0,1) and d = -5 give (0,0,5).
    ''' </summary>
    Public Shared Function getArbitraryPointOnPlane(plane As Plane3) As Point3
        Return New Point3(-plane.d * plane.normal.x, -plane.d * plane.normal.y, -plane.d * plane.normal.z)
    End Function

    ''' <summary>
    ''' The dot product acts as the cosine of the angle only for unit normals. Anti-parallel normals
    ''' also count as parallel.
    ''' </summary>
    Public Shared Function Parallel(p1 As Plane3, p2 As Plane3) As Boolean
        Dim cos_theta_raw As Double = p1._normal.dotProduct(p2._normal)
        If cos_theta_raw > 0.99999999 OrElse cos_theta_raw < -0.99999999 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub New(normal As Vector3, d As Double)
        _normal = normal
        _d = d
    End Sub

    ''' <summary>
    ''' The plane through point with the given normal, stored as given.
    ''' </summary>
    Public Sub New(point As Point3, normal As Vector3)
        ' Choosing d = -point·normal makes the given point satisfy the plane equation exactly.
        Me.New(normal, -point.dotProduct(normal))
    End Sub

    Public Function GetFacingVector() As Vector3
        ' Keeps only the horizontal part of the normal and rescales it.
        Return New Vector3(Me.normal.x, Me.normal.y, 0.0).norm
    End Function

    Public Function isFacing(point As Point3) As Boolean
        Return Plane3.testPoint(point, Me)
    End Function

    ''' <summary>
    ''' Compares d and each normal component within PRECISION. Scaled or reversed descriptions of
    ''' the same plane, such as (n, d) and (2n, 2d), are therefore not equal.
    ''' </summary>
    Public Overloads Function Equals(other As Plane3) As Boolean

        If other Is Nothing Then
            Return False
        End If
        If Me Is other Then
            Return True
        End If
        If Not DoubleHelper.DoubleEquals(Me.d, other.d, PRECISION) Then
            Return False
        End If
        If Not DoubleHelper.DoubleEquals(Me.normal.x, other.normal.x, PRECISION) Then
            Return False
        End If

        If Not DoubleHelper.DoubleEquals(Me.normal.y, other.normal.y, PRECISION) Then
            Return False
        End If

        If Not DoubleHelper.DoubleEquals(Me.normal.z, other.normal.z, PRECISION) Then
            Return False
        End If
        Return True
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        If Me Is obj Then
            Return True
        End If

        ' Requires an exact runtime type match, so a subclass instance never equals a base Plane3
        ' through this overload.
        If obj Is Nothing OrElse Not obj.GetType() Is Me.GetType() Then
            Return False
        Else
            Return Equals(CType(obj, Plane3))
        End If

    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HashCodes.CreateHashCode()
    End Function

End Class

End Namespace
