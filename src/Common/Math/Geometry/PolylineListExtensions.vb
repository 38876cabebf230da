' Extensions over collections of polylines: one pools every vertex to compute a single combined
' bounding box, and the other maps each polyline through the same transformation matrix into a new
' list.
Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Math.Geometry
    Public Module PolylineListExtensions

        ''' <summary>
        ''' Get Limited bounding box for list of polylines.
        '''</summary>
        <Extension()>
        Public Function GetBoundingBoxPoints(polylines As IEnumerable(Of Polyline)) As Tuple(Of Point3, Point3)

            ' Null or empty input gives Nothing rather than a box.
            If polylines Is Nothing OrElse polylines.Count = 0 Then
                Return Nothing
            End If

            Dim allPoints As New List(Of Point3)

            For Each polyline As Polyline In polylines

                allPoints.AddRange(polyline.Points)

            Next

            Return allPoints.boundingBox()

        End Function

        <Extension()>
        Public Function GetTransformedPolylines(polylines As IEnumerable(Of Polyline), transformationMatrix As Double(,)) As IEnumerable(Of Polyline)

            ' Null or empty input is returned as it is, so Nothing stays Nothing; any other input
            ' produces a freshly built list.
            If polylines Is Nothing OrElse polylines.Count = 0 Then
                Return polylines
            End If

            Dim LP As New List(Of Polyline)

            For Each polyline As Polyline In polylines

                LP.Add(polyline.GetTransformedPolyline(transformationMatrix))

            Next

            Return LP

        End Function

    End Module

End Namespace
