Imports ZaltaLor.Serialization

Namespace Common.Math.Geometry

    Public Module Point3Factory

        Public Function CreateMidPoint(p1 As Point3, p2 As Point3) As Point3
            Return New Point3((p1.x + p2.x) / 2, (p1.y + p2.y) / 2, (p1.z + p2.z) / 2)
        End Function

        ''' <summary>
        ''' Rotates about the Z axis by theta (radians), right-hand rule: X turns towards Y.
        ''' </summary>
        Public Function CreatePointRotatedAboutZ(point As Point3, theta As Double) As Point3
            Dim c As Double = System.Math.Cos(theta), s As Double = System.Math.Sin(theta)
            Return New Point3(point.x * c - point.y * s, point.x * s + point.y * c, point.z)
        End Function

        ''' <summary>
        ''' Rotates about the Y axis by phi (radians), right-hand rule: Z turns towards X.
        ''' </summary>
        Public Function CreatePointRotatedAboutY(point As Point3, phi As Double) As Point3
            Dim c As Double = System.Math.Cos(phi), s As Double = System.Math.Sin(phi)
            Return New Point3(point.x * c + point.z * s, point.y, -point.x * s + point.z * c)
        End Function

        ''' <summary>
        ''' Rotates about the X axis by phi (radians), right-hand rule: Y turns towards Z.
        ''' </summary>
        Public Function CreatePointRotatedAboutX(point As Point3, phi As Double) As Point3
            Dim c As Double = System.Math.Cos(phi), s As Double = System.Math.Sin(phi)
            Return New Point3(point.x, point.y * c - point.z * s, point.y * s + point.z * c)
        End Function

        ''' <summary>
        ''' Axis numbers are: X = 0, Y = 1, Z = 2
        ''' </summary>
        Public Function CreateRotatedPoint(point As Point3, angleInRadians As Double, axisNumber As Integer) As Point3
            Select Case axisNumber
                Case 0
                    Return CreatePointRotatedAboutX(point, angleInRadians)
                Case 1
                    Return CreatePointRotatedAboutY(point, angleInRadians)
                Case 2
                    Return CreatePointRotatedAboutZ(point, angleInRadians)
                Case Else
                    Throw New ArgumentOutOfRangeException("axisNumber")
            End Select
        End Function

        ''' <summary>
        ''' Multiplies the matrix with the point as a column (x, y, z, 1). A 4-column matrix adds its
        ''' last column as the translation; a 3x3 matrix only rotates and scales.
        ''' </summary>
        Public Function CreateTransformedPoint(point As Point3, transformation As Double(,)) As Point3
            Dim p As Point3 = CType(Vector3.transform(point, transformation), Point3)
            If transformation.GetLength(1) > 3 Then p += New Vector3(transformation(0, 3), transformation(1, 3), transformation(2, 3))
            Return p
        End Function

        Public Function JSONClone(p As Point3) As Point3
            If p Is Nothing Then Return Nothing
            Return Point3DP.LoadFromDataPackage(p.GetDataPackage())
        End Function

    End Module

End Namespace
