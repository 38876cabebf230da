Imports System.Runtime.CompilerServices

Namespace Common.Math.Geometry

    Public Module Point3ListExtensions

        ''' <summary>
        ''' The two extremities of the axis-aligned box containing all points (minimum, maximum)
        ''' </summary>
        <Extension()>
        Public Function boundingBox(points As IEnumerable(Of Point3)) As Tuple(Of Point3, Point3)
            Dim minX, minY, minZ As Double, maxX, maxY, maxZ As Double
            minX = Double.PositiveInfinity : minY = Double.PositiveInfinity : minZ = Double.PositiveInfinity
            maxX = Double.NegativeInfinity : maxY = Double.NegativeInfinity : maxZ = Double.NegativeInfinity
            For Each p As Point3 In points
                minX = System.Math.Min(minX, p.x) : maxX = System.Math.Max(maxX, p.x)
                minY = System.Math.Min(minY, p.y) : maxY = System.Math.Max(maxY, p.y)
                minZ = System.Math.Min(minZ, p.z) : maxZ = System.Math.Max(maxZ, p.z)
            Next
            Return New Tuple(Of Point3, Point3)(New Point3(minX, minY, minZ), New Point3(maxX, maxY, maxZ))
        End Function

        ''' <summary>
        ''' The centroid (mean) of the points
        ''' </summary>
        <Extension()>
        Public Function Centroid(points As IEnumerable(Of Point3)) As Point3
            Dim x, y, z As Double, n As Integer
            For Each p As Point3 In points
                x += p.x : y += p.y : z += p.z : n += 1
            Next
            Return New Point3(x / n, y / n, z / n)
        End Function

        ''' <summary>
        ''' Whether a point lies within the given distance of one of the points
        ''' </summary>
        <Extension()>
        Public Function ContainsPoint(points As IEnumerable(Of Point3), point As Point3, tolerance As Double) As Boolean
            Return points.Any(Function(p) p.distanceTo(point) <= tolerance)
        End Function

    End Module

End Namespace
