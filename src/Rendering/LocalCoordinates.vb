' Static helpers that take geometry given in a local coordinate system back to world space and
' then on to viewing coordinates or screen points. A local system is given either as a
' CoordinatePlane3, whose XY transform is inverted, or as a Frame, whose own ToWorld does the
' conversion. Every method other than To_World first converts to world with a To_World overload.
' It then hands the world geometry to WorldCoordinates for the viewing or viewport step.
Option Strict On
Option Explicit On

Imports ZaltaLor.Common.Math.Geometry

Namespace Rendering
Public Class LocalCoordinates

    ''' <summary>
    ''' Private constructor keeps the class from being created outside it; all members are shared.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Each vertex goes through the point overload below, which keeps vertex order and count. The
    ''' plane's matrix is built and inverted again for every vertex.
    ''' </summary>
    Public Shared Function [To_World](ByVal plane As CoordinatePlane3, ByVal polyline As Polyline) As Polyline

        Dim polyline_world_points As List(Of Point3)

        polyline_world_points = New List(Of Point3)

        For Each current_local_point As Point3 In polyline.Points
            Call polyline_world_points.Add(To_World(plane, current_local_point))
        Next

        Return New Polyline(polyline_world_points)

    End Function

    Public Shared Function To_World(ByVal plane As CoordinatePlane3, ByVal point As Point3) As Point3
        ' Inverting the matrix built from the plane's XY transform gives the reverse mapping,
        ' which is applied to the point through its rows. The plane and point must not be Nothing,
        ' since neither is checked here.
        Return point.transform(Matrix4.Inverse(New Matrix4(plane.getXYTransform)).Rows)
    End Function

    Public Shared Function To_World(ByVal frame As Frame, ByVal polyline As Polyline) As Polyline

        ' Input test
        If frame Is Nothing OrElse polyline Is Nothing Then
            ' A missing frame or polyline gives Nothing rather than an exception, unlike
            ' ViewingCoordinates.To_World, which throws.
            Return Nothing
        Else
            Dim polyline_view_point As List(Of Point3) = New List(Of Point3)

            For Each polyline_local_point As Point3 In polyline.Points
                Dim polyline_view_point_ As Point3 = To_World(frame, polyline_local_point)

                ' The conversion is all or nothing: if the second of three vertices gives Nothing,
                ' the method returns Nothing rather than a two-vertex polyline.
                If polyline_view_point_ Is Nothing Then
                    Return Nothing
                Else
                    Call polyline_view_point.Add(polyline_view_point_)
                End If
            Next

            Return New Polyline(polyline_view_point)
        End If

    End Function

    Public Shared Function To_World(ByVal frame As Frame, ByVal point As Point3) As Point3

        ' Input test
        If frame Is Nothing OrElse point Is Nothing Then
            Return Nothing
        Else
            ' Delegates entirely to the frame's ToWorld; a Nothing from there is passed on and
            ' makes the polyline overload give up.
            Return frame.ToWorld(point)
        End If

    End Function

    Public Shared Function Project_To_View(ByVal local_point As Point3, ByVal local_plane As CoordinatePlane3, ByVal viewing_plane As CoordinatePlane3) As Point3

        ' Input test
        If local_point Is Nothing OrElse viewing_plane Is Nothing OrElse local_plane Is Nothing Then
            Return Nothing
        Else
            ' The plane's inverse XY transform reaches world space, then WorldCoordinates
            ' re-expresses that world point in the viewing plane's system.
            Dim world_point As Point3 = To_World(local_plane, local_point)
            Dim view_point As Point3 = WorldCoordinates.To_ViewingCoordinateSystem(viewing_plane, world_point)

            Return view_point
        End If

    End Function

    Public Shared Function To_Screen(ByVal local_polyline As Polyline, ByVal local_plane As CoordinatePlane3, ByVal viewing_plane As CoordinatePlane3, ByVal viewport As Viewport) As PointF

        Dim world_polyline As Polyline = To_World(local_plane, local_polyline)
        ' The intersection is done in world space, so the polyline is converted before it is
        ' tested against the viewing plane.
        Dim intersection_points As List(Of Point3) = ZaltaLor.Common.Math.Geometry.Intersections.PolylineIntersectionPoints(viewing_plane, world_polyline)

        If intersection_points Is Nothing OrElse intersection_points.Count = 0 Then
            ' NaN coordinates mean no intersection was found; callers must test for NaN because
            ' neither Nothing nor an exception is returned.
            Return New PointF(Single.NaN, Single.NaN)
        Else
            ' Only the first intersection is projected: if the polyline crosses the plane at three
            ' places, the other two are dropped. This is a world-space point, which is what
            ' WorldCoordinates.Project_To_Screen receives.
            Dim local_point As Point3 = intersection_points.First()
            Dim screen_point As PointF = WorldCoordinates.Project_To_Screen(local_point, viewing_plane, viewport)

            Return screen_point
        End If

    End Function

    Public Shared Function [Project_To_Screen](ByVal local_polyline As Polyline, ByVal local_plane As CoordinatePlane3, ByVal viewing_plane As CoordinatePlane3, ByVal viewport As Viewport) As PolylineF

        ' Input test
        If local_polyline Is Nothing OrElse viewing_plane Is Nothing OrElse local_plane Is Nothing OrElse viewport Is Nothing Then
            Return Nothing
        Else
            Dim screen_points As New List(Of PointF)

            For Each local_point As Point3 In local_polyline.Points
                ' Each vertex is projected on its own, and a Nothing vertex still adds a NaN
                ' point. The result thus keeps one screen point per input vertex, unlike the Frame
                ' overload of To_World, which abandons the whole polyline.
                Call screen_points.Add(Project_To_Screen(local_point, local_plane, viewing_plane, viewport))
            Next

            Return New PolylineF(screen_points, Nothing)
        End If

    End Function

    Public Shared Function [Project_To_Screen](ByVal local_point As Point3, ByVal local_plane As CoordinatePlane3, ByVal viewing_plane As CoordinatePlane3, ByVal viewport As Viewport) As PointF

        ' Input test
        If local_point Is Nothing OrElse viewing_plane Is Nothing OrElse local_plane Is Nothing OrElse viewport Is Nothing Then
            ' Failure is reported through NaN coordinates, matching To_Screen, instead of Nothing.
            Return New PointF(Single.NaN, Single.NaN)
        Else
            Dim world_point As Point3 = To_World(local_plane, local_point)
            Dim screen_point As PointF = WorldCoordinates.Project_To_Screen(world_point, viewing_plane, viewport)

            Return screen_point
        End If

    End Function

End Class
End Namespace
