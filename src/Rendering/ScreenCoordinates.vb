' Runs the rendering steps backwards, turning screen positions into viewing-plane, world or local
' coordinates. Every path starts with To_Viewing_Plane, which undoes the viewport matrix. The 2D
' result then goes to ViewportCoordinates and, for local results, also to WorldCoordinates.
' Missing input is reported differently per method: as the point unchanged, as Nothing, as NaN, or
' as an exception raised in ViewingCoordinates.
Option Strict On
Option Explicit On

Imports ZaltaLor.Common.Math.Geometry

Namespace Rendering
Public Class ScreenCoordinates

    Private Sub New()

    End Sub

    Public Shared Function To_Viewing_Plane(ByVal viewport As Viewport, ByVal point As PointF) As PointF

        ' Input test
        If viewport Is Nothing OrElse viewport.Matrix Is Nothing Then
            ' Without a viewport matrix, screen and viewing-plane coordinates are treated as
            ' identical. To_Local does no checks of its own and so inherits this pass-through.
            Return point
        Else
            ' TransformPoints works on an array in place, so the point is wrapped in a one-element
            ' array and read back from index 0.
            Dim points As PointF() = {point}

            viewport.MatrixInverse.TransformPoints(points)

            Return points(0)
        End If

    End Function

    Public Shared Function To_ViewingCoordinates(ByVal viewport As Viewport, ByVal point As PointF) As Point3

        ' Input test
        If viewport Is Nothing OrElse viewport.Matrix Is Nothing Then
            ' Unlike To_Viewing_Plane, a missing matrix gives Nothing here. The Frame overload of
            ' To_World passes that Nothing to ViewingCoordinates.To_World, which then throws
            ' ArgumentNullException.
            Return Nothing
        Else
            Dim pointF As PointF = To_Viewing_Plane(viewport, point)
            Return ViewportCoordinates.To_ViewingCoordinates(pointF)
        End If

    End Function

    Public Shared Function [To_World](ByVal viewport As Viewport, ByVal viewing_plane As CoordinatePlane3, ByVal point As PointF) As Point3

        ' Input test
        If viewport Is Nothing OrElse viewport.Matrix Is Nothing OrElse viewing_plane Is Nothing Then
            ' A NaN point, not Nothing, signals missing input in this overload.
            Return New Point3(Double.NaN, Double.NaN, Double.NaN)
        Else
            Dim viewing_plane_view_point As PointF = To_Viewing_Plane(viewport, point)
            Dim viewing_world_point As Point3 = ViewportCoordinates.To_World(viewing_plane, CType(viewing_plane_view_point, Point2))

            Return viewing_world_point
        End If

    End Function

    Public Shared Function To_World(ByVal viewport As Viewport, ByVal viewing_coordinate_system As Frame, ByVal point As PointF) As Point3
        Return ViewingCoordinates.To_World(viewing_coordinate_system, To_ViewingCoordinates(viewport, point))
    End Function

    Public Shared Function [To_Local](ByVal viewport As Viewport, ByVal viewing_plane As CoordinatePlane3, ByVal local_plane As CoordinatePlane3, ByVal point1 As PointF, ByVal point2 As PointF) As Vector3
        Dim viewing_point_1 As PointF = To_Viewing_Plane(viewport, point1)
        Dim viewing_point_2 As PointF = To_Viewing_Plane(viewport, point2)
        ' Only the difference between the two converted points goes on to world and local space,
        ' so the result is a displacement with no position attached.
        Dim vectorF As VectorF = VectorF.FromDifferenceOf(viewing_point_1, viewing_point_2)
        Dim world_vector As Vector3 = ViewportCoordinates.To_World(viewing_plane, vectorF)
        Dim local_vector As Vector3 = WorldCoordinates.To_ViewingCoordinateSystem(local_plane, world_vector)

        Return local_vector
    End Function

    Public Shared Function To_Local(ByVal viewport As Viewport, ByVal viewing_plane As CoordinatePlane3, ByVal local_plane As CoordinatePlane3, ByVal point As PointF) As Point3
        ' Three steps follow: the viewport matrix is undone, the 2D point is lifted onto the
        ' viewing plane in world space, and then it is expressed in the local plane's system.
        Dim viewing_point As PointF = To_Viewing_Plane(viewport, point)
        Dim world_point As Point3 = ViewportCoordinates.To_World(viewing_plane, CType(viewing_point, Point2))
        Dim local_point As Point3 = WorldCoordinates.To_LocalCoordinateSystem(local_plane, world_point)

        Return local_point
    End Function

End Class
End Namespace
