' Converts points and polylines given in a viewing coordinate system into local-plane or world
' coordinates. The plane overload reaches world space through LocalCoordinates.To_World and the
' local plane through WorldCoordinates. The Frame overloads use the frame's own ToWorld and reject
' Nothing arguments with exceptions.
Option Strict On
Option Explicit On

Imports ZaltaLor.Common.Math.Geometry

Namespace Rendering
Public Class ViewingCoordinates

    Private Sub New()

    End Sub

    Public Shared Function [To_Local](ByVal viewing_plane As CoordinatePlane3, ByVal local_plane As CoordinatePlane3, ByVal point_in_viewing_coordinates As Point3) As Point3

        ' The viewing plane is treated as a local system here, so its inverse XY transform lifts
        ' the point into world space before it is re-expressed in local_plane.
        Dim world_point As Point3 = LocalCoordinates.To_World(viewing_plane, point_in_viewing_coordinates)
        Dim local_point As Point3 = WorldCoordinates.To_LocalCoordinateSystem(local_plane, world_point)

        Return local_point

    End Function

    Public Shared Function [To_World](ByVal viewing_coordinate_system As Frame, ByVal polyline As Polyline) As Polyline

        ' Input test
        If viewing_coordinate_system Is Nothing Then
            ' This throws where the LocalCoordinates Frame overloads return Nothing. The string
            ' becomes the exception's message, because this constructor overload takes a message
            ' and an inner exception.
            Throw New ArgumentNullException("viewing_coordinate_system", New Exception())
        End If
        If polyline Is Nothing Then
            Throw New ArgumentNullException("polyline", New Exception())
        End If

        Dim polyline_world_points As New List(Of Point3)

        For Each current_view_point As Point3 In polyline.Points
            ' Each vertex goes straight to the frame's ToWorld, keeping vertex order and count.
            Call polyline_world_points.Add(viewing_coordinate_system.ToWorld(current_view_point))
        Next

        Return New Polyline(polyline_world_points)

    End Function

    Public Shared Function [To_World](ByVal viewing_coordinate_system As Frame, ByVal point As Point3) As Point3

        ' Input test
        If viewing_coordinate_system Is Nothing Then
            Throw New ArgumentNullException("viewing_coordinate_system", New Exception())
        End If
        If point Is Nothing Then
            Throw New ArgumentNullException("point", New Exception())
        End If

        Dim world_point As Point3 = viewing_coordinate_system.ToWorld(point)

        Return world_point

    End Function

End Class
End Namespace
