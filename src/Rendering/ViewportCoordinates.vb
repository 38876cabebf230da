Option Strict On
Option Explicit On

Imports ZaltaLor.Common.Math.Geometry

Namespace Rendering
    ''' <summary>
    ''' Conversions between the 2-D coordinates on the viewing plane and the screen or world.
    ''' </summary>
    Public Module ViewportCoordinates

        ''' <summary>
        ''' As in ScreenCoordinates.To_Viewing_Plane, a viewport without a matrix leaves the point
        ''' unchanged.
        ''' </summary>
        Public Function To_Screen(ByVal viewport As Viewport, ByVal point As PointF) As PointF
            If viewport.Matrix Is Nothing Then Return point
            Dim points As PointF() = {point}
            viewport.Matrix.TransformPoints(points)
            Return points(0)
        End Function

        ''' <summary>
        ''' A point on the viewing plane has no depth, so its viewing z is 0.
        ''' </summary>
        Public Function To_ViewingCoordinates(ByVal point As PointF) As Point3
            Return New Point3(point.X, point.Y, 0)
        End Function

        Public Function To_World(ByVal viewing_plane As CoordinatePlane3, ByVal point As Point2) As Point3
            Return viewing_plane.getPointAt(point)
        End Function

        Public Function To_World(ByVal viewing_plane As CoordinatePlane3, ByVal vector As VectorF) As Vector3
            Return vector.X * viewing_plane.uVector + vector.Y * viewing_plane.vVector
        End Function

    End Module
End Namespace
