Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Geometry

Namespace Rendering
    <LicenseProvider(GetType(ComponentLicenseProvider))>
    Public Class WorldCoordinates
        ''' <summary>
        ''' Private constructor: the class is only a set of Shared helpers and is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs once, before first use of the type; if the licence check throws, the type cannot be
        ''' used afterwards.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(WorldCoordinates))
        End Sub

        ''' <summary>
        ''' Konvertuje (Projektuje) zadaný 3D bod zo zadaného svetové súradnicového systému do 2D obrazovkového súradnicového systému.
        ''' </summary>
        ''' <param name="world_point"></param>
        ''' <param name="viewing_plane"></param>
        ''' <param name="viewport"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Project_To_Screen(ByVal world_point As Point3, ByVal viewing_plane As CoordinatePlane3, ByVal viewport As Viewport) As PointF
            ' Null input yields a NaN point instead of an exception, so callers must check for NaN
            ' before drawing.
            If world_point Is Nothing OrElse viewing_plane Is Nothing OrElse viewport Is Nothing Then Return New PointF(Single.NaN, Single.NaN)

            ' The point is first put onto the plane and only then expressed in its local axes, so
            ' only x and y go on to the screen.
            Dim pt1 As Point3 = viewing_plane.project(world_point)
            Dim pt2 As Point3 = To_ViewingCoordinateSystem(viewing_plane, pt1)
            Return ViewportCoordinates.To_Screen(viewport, New PointF(CSng(pt2.x), CSng(pt2.y)))
        End Function

        Public Overloads Shared Function Project_To_Screen(ByVal polyline As Polyline, ByVal viewing_plane As CoordinatePlane3, ByVal viewport As Viewport) As PolylineF
            ' Unlike the point overload, null input here gives Nothing rather than NaN.
            If polyline Is Nothing OrElse viewing_plane Is Nothing OrElse viewport Is Nothing Then Return Nothing

            Dim points As New List(Of PointF)
            For Each point3 As Point3 In polyline.Points
                ' A null vertex becomes a NaN point, so output indices still match
                ' polyline.Points.
                points.Add(Project_To_Screen(point3, viewing_plane, viewport))
            Next
            Return New PolylineF(points, Nothing)
        End Function

        ''' <summary>
        ''' Konvertuje zadaný 3D bod do lokálneho súradnicového systému viewing_plane a zahodí Z súradnicu.
        ''' </summary>
        ''' <param name="point"></param>
        ''' <param name="viewing_plane"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Project_To_Viewing_Plane(ByVal point As Point3, ByVal viewing_plane As CoordinatePlane3) As PointF
            ' There is no null check here; a null point or plane fails on the member call.
            Dim viewPlane_xyTransform(,) As Double = viewing_plane.getXYTransform()
            Dim pointInViewPlaneCoordinates As Point3 = point.transform(viewPlane_xyTransform)
            ' Double to Single narrowing drops precision for large or finely spaced coordinates.
            Return New PointF(CSng(pointInViewPlaneCoordinates.x), CSng(pointInViewPlaneCoordinates.y))
        End Function

        ''' <summary>
        ''' Konvertuje zadaný 3D vector do lokálneho súradnicového systému viewing_plane a zahodí Z súradnicu.
        ''' </summary>
        ''' <param name="vector"></param>
        ''' <param name="viewing_plane"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Project_To_Viewing_Plane(ByVal vector As Vector3, ByVal viewing_plane As CoordinatePlane3) As PointF
            Dim viewPlane_xyTransform(,) As Double = viewing_plane.getXYTransform()
            ' Vectors go through their own transform overload, kept apart from the point version.
            Dim vectorInViewPlaneCoordinates As Vector3 = vector.transform(viewPlane_xyTransform)
            Return New PointF(CSng(vectorInViewPlaneCoordinates.x), CSng(vectorInViewPlaneCoordinates.y))
        End Function

        ''' <summary>
        ''' Konvertuje súradnice bodu world_point zo svetového súradnicového systému do súradnicového systému viewing_plane, zahodí Z-súradnicu.
        ''' </summary>
        ''' <param name="viewing_plane"></param>
        ''' <param name="world_point"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function To_ViewingCoordinateSystem(ByVal viewing_plane As CoordinatePlane3, ByVal world_point As Point3) As Point3
            Dim world_to_view_xy_transform As Double(,) = viewing_plane.getXYTransform()
            Return world_point.transform(world_to_view_xy_transform)
        End Function

        ''' <summary>
        ''' Konvertuje súradnice vektora world_vector zo svetového súradnicového systému do súradnicového systému viewing_plane, zahodí Z-súradnicu.
        ''' </summary>
        ''' <param name="viewing_plane"></param>
        ''' <param name="world_vector"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function To_ViewingCoordinateSystem(ByVal viewing_plane As CoordinatePlane3, ByVal world_vector As Vector3) As Vector3
            Dim world_to_view_xy_transform As Double(,) = viewing_plane.getXYTransform()
            Return world_vector.transform(world_to_view_xy_transform)
        End Function

        ''' <summary>
        ''' Konvertuje (projektuje) bod world_point zo svetového súradnicového systému do súradnicového systému local_plane, zachová aj Z (teda hlbku v tomto súradnicovom systéme) zložku vo výslednom bode.
        ''' </summary>
        ''' <param name="local_plane">Súradnicový systém do ktorého sa transformuje bod.</param>
        ''' <param name="world_point">Bod v svetovom súradnicovom systéme (World Coordinate System).</param>
        ''' <returns>Bod World_Point transformovaný do lokálneho súradnicového systému local_plane.</returns>
        ''' <remarks></remarks>
        Public Shared Function To_LocalCoordinateSystem(ByVal local_plane As CoordinatePlane3, ByVal world_point As Point3) As Point3
            'Do what To_ViewingCoordinateSystem() does.
            Return To_ViewingCoordinateSystem(local_plane, world_point)
        End Function
    End Class
End Namespace
