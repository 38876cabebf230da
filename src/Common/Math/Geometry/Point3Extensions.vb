Imports iRing.Utilities.Serialization
Imports ZaltaLor.Serialization
Imports ZaltaLor.Extensions

Namespace Common.Math.Geometry

Public Module Point3Extensions

    ''' <summary>
    ''' Gets an object that can be used to serialize a Point3
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDataPackage(p As Point3) As Point3DP
        Return Point3DP.GetDataPackage(p)
    End Function

    ''' <summary>
    ''' Returns the dot product of the point treated as a vector and the specified vector
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function dotProduct(p As Point3, v As Vector3) As Double
        ' A null argument gives NaN instead of an exception, so the NaN carries into later
        ' arithmetic rather than stopping it.
        If p Is Nothing OrElse v Is Nothing Then Return Double.NaN
        Return (v.x * p.x + v.y * p.y + v.z * p.z)
    End Function

    ''' <summary>
    ''' "subtracts" two points to produce a vector.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Minus(p1 As Point3, p2 As Point3) As Vector3

        If p1 Is Nothing AndAlso p2 Is Nothing Then Throw New ArgumentNullException("Both points cannot be null")

        ' When only one point is null, that point is treated as the origin.
        If p1 Is Nothing Then
            Return New Vector3(-p2.x, -p2.y, -p2.z)
        ElseIf p2 Is Nothing Then
            Return New Vector3(p1.x, p1.y, p1.z)
        Else
            Return New Vector3(p1.x - p2.x, p1.y - p2.y, p1.z - p2.z)
        End If

    End Function

    ''' <summary>
    ''' Subtracts a vector from a point, producing a new point
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Minus(p As Point3, v As Vector3) As Point3
        If p Is Nothing AndAlso v Is Nothing Then Throw New ArgumentNullException("Both parameters cannot be null")
        If p Is Nothing Then Throw New ArgumentNullException("Point cannot be null")
        ' A null vector returns the very same point instance, not a new one, so the caller shares
        ' it with the input.
        If v Is Nothing Then Return p
        Return New Point3(p.x - v.x, p.y - v.y, p.z - v.z)
    End Function

    ''' <summary>
    ''' Adds a vector to a point, producing a new point
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Plus(p As Point3, v As Vector3) As Point3
        If p Is Nothing AndAlso v Is Nothing Then Throw New ArgumentNullException("Both parameters cannot be null")
        If p Is Nothing Then Throw New ArgumentNullException("Point cannot be null")
        ' As in Minus, a null vector returns the input instance itself.
        If v Is Nothing Then Return p
        Return New Point3(p.x + v.x, p.y + v.y, p.z + v.z)
    End Function

    ''' <summary>
    ''' compare points - could use IEquitable interface
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function EqualValue(p1 As Point3, p2 As Point3) As Boolean

        ' Null never equals anything, not even another null.
        If p1 Is Nothing OrElse p2 Is Nothing Then Return False
        If p1 Is p2 Then Return True

        ' The 1e-11 tolerance is absolute and checked per axis, so it does not scale with
        ' coordinate size. Points off by 1e-11 on every axis still match, although they are about
        ' 1.7e-11 apart.
        If System.Math.Abs(p1.x - p2.x) > 0.00000000001 Then
            Return False
        End If
        If System.Math.Abs(p1.y - p2.y) > 0.00000000001 Then
            Return False
        End If
        If System.Math.Abs(p1.z - p2.z) > 0.00000000001 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' compare points with a specified precision
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function EffectivelyEqualValue(p1 As Point3, p2 As Point3, Optional precision As Double = 0.00001) As Boolean

        ' Same null and identity rules as EqualValue, but the tolerance defaults to 1e-5 and is
        ' applied to each axis separately.
        If p1 Is Nothing OrElse p2 Is Nothing Then Return False
        If p1 Is p2 Then Return True

        If Not p1.x.EffectivelyEquals(p2.x, precision) _
        OrElse Not p1.y.EffectivelyEquals(p2.y, precision) _
        OrElse Not p1.z.EffectivelyEquals(p2.z, precision) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' distance between points
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function distanceTo(p1 As Point3, p2 As Point3) As Double

        ' Null input gives NaN, as in dotProduct.
        If p1 Is Nothing OrElse p2 Is Nothing Then Return Double.NaN
        ' Raising to 0.5 takes the square root; from (0,0,0) to (3,4,0) this gives 5.
        Return System.Math.Pow(((p1.x - p2.x) ^ 2 + (p1.y - p2.y) ^ 2 + (p1.z - p2.z) ^ 2), 0.5)

    End Function

    ''' <summary>
    ''' the midpoint between two points
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function midpoint(p1 As Point3, p2 As Point3) As Point3
        Return Point3Factory.CreateMidPoint(p1, p2)
    End Function

#Region " Rotations "

    ''' <summary>
    ''' rotates the point about the Z axis by angle theta (radians) using the right-hand rule
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function rotateAboutZ(point As Point3, theta As Double) As Point3
        Return Point3Factory.CreatePointRotatedAboutZ(point, theta)
    End Function

    ''' <summary>
    ''' rotates the point about the Y axis by angle theta (radians) using the right-hand rule
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function rotateAboutY(point As Point3, phi As Double) As Point3
        Return Point3Factory.CreatePointRotatedAboutY(point, phi)
    End Function

    ''' <summary>
    ''' rotates the point about the X axis by angle theta (radians) using the right-hand rule
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function rotateAboutX(point As Point3, phi As Double) As Point3
        Return Point3Factory.CreatePointRotatedAboutX(point, phi)
    End Function

#End Region

#Region " Axis Based Transformation "

    ''' <summary>
    ''' Transform the point using the specified transformation
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function transform(point As Point3, transformation As Double(,)) As Point3
        Return Point3Factory.CreateTransformedPoint(point, transformation)
    End Function

    ''' <summary>
    ''' Rotates the point about the specified axi by an angle expressed in radians. 
    ''' Axis numbers are: X = 0, Y = 1, Z = 2
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function rotateAboutAxis(point As Point3, angleInRadians As Double, axisNumber As Integer) As Point3
        Return Point3Factory.CreateRotatedPoint(point, angleInRadians, axisNumber)
    End Function

#End Region

    ''' <summary>
    ''' The point as a double array
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function toDoubles(point As Point3) As Double()
        If point Is Nothing Then Return Nothing
        Return New Double() {point.x, point.y, point.z}
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function toVector3(p As Point3) As Vector3
        Return New Vector3(p.x, p.y, p.z)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Clone(p As Point3) As Point3
        Return Point3Factory.JSONClone(p)
    End Function

    ''' <summary>
    ''' Converts the 3D point to a 2D point by transforming the point and then
    ''' rejecting the y values. Xm = xx; Ym = zz (AutoCad generally treats Z as the up value)
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function To2d(point As Point3, transform As Double(,)) As System.Drawing.PointF

        ' A null point gives PointF.Empty, which is (0,0) and cannot be told apart from a real
        ' point projected onto the origin.
        If point Is Nothing Then Return System.Drawing.PointF.Empty
        Dim p As Point3 = point.transform(transform)
        ' The transformed y is dropped and z becomes the 2D vertical, so a transformed (1,2,3)
        ' maps to (1,3). CSng narrows to single precision, so very small differences may collapse.
        Return New System.Drawing.PointF(CSng(p.x), CSng(p.z))

    End Function

End Module
End Namespace
