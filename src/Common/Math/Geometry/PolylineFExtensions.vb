' Builds the outline of a polyline widened by a radius, as merged shapes. Each segment gives a
' rectangle and a circle at its end point, so joints come out rounded. With end caps, a circle at
' the first point is added too; without them, the circle at the last point is removed. Every piece
' becomes a complex polygon with no holes, and all are merged in one union.
Imports System.Collections.Generic
Imports System.Linq

Namespace Common.Math.Geometry

    Public Module PolylineFExtensions

        Const CircleFidelity As Integer = 100

        Public Function CreatePolylineOutline(ByVal polyline As PolylineF, _
                                              ByVal radialThickness As Single, _
                                              ByVal withEndCaps As Boolean) As List(Of ComplexPolygonF)
            If polyline Is Nothing Then Throw New ArgumentException(ResourcesZaltaLor.EXCEPTION_EMPTY_PARAMETER)
            If polyline.Points Is Nothing OrElse polyline.Points.Count < 2 Then : Throw New ArgumentException(ResourcesZaltaLor.EXCEPTION_PARAMETER_INCOMPLETE)
            End If

            If Double.IsNaN(polyline.Length) Then : Throw New ArgumentException(ResourcesZaltaLor.EXCEPTION_INVALID_PARAMETER)
            End If

            If radialThickness < 0 Then Throw New ArgumentException(ResourcesZaltaLor.EXCEPTION_VALUE_NEGATIVE)

            Dim polygons As New List(Of PolygonF)
            If withEndCaps Then
                polygons.Add(PointFExtensions.GetCircleOutline(polyline.Points.First, radialThickness, CircleFidelity))
            End If

            For Each segment As LineSegmentF In polyline.Segments
                polygons.Add(LineSegmentFExtensions.GetSegmentPolygon(segment, radialThickness))
                ' This circle rounds the joint into the next segment; on the last segment it is
                ' the cap at the final point.
                polygons.Add(PointFExtensions.GetCircleOutline(segment.P2, radialThickness, CircleFidelity))
            Next

            If Not withEndCaps Then
                ' The last entry is always the circle at the final point, so removing it leaves
                ' that end flat.
                polygons.RemoveAt(polygons.Count - 1)
            End If

            Dim cpolygons As New List(Of ComplexPolygonF)
            ' The union takes complex polygons, so each piece is wrapped with an empty hole list.
            polygons.ForEach(Sub(p As PolygonF) cpolygons.Add(New ComplexPolygonF(p, New List(Of PolygonF))))

            Return ComplexPolygonFExtensions.UnionPolygon(cpolygons)

        End Function

    End Module

End Namespace
