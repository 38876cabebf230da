' Converts a Polyline to and from a PolylineDP, copying each point through Point3DP in list order
' so a round trip keeps the point sequence.
Imports ZaltaLor.Common.Math.Geometry

Namespace Serialization
Public Class PolylineDP

        Public Property Points As List(Of Point3DP)

        Public Shared Function GetDataPackage(ByVal item As Polyline) As PolylineDP

            Dim v As New PolylineDP


            ' A fresh list is made here, so the package never holds the polyline's own collection.
            v.Points = New List(Of Point3DP)

            For Each p In item.Points

                v.Points.Add(Point3DP.GetDataPackage(p))

            Next

            Return v

        End Function


        Public Shared Function LoadFromDataPackage(ByVal dp As PolylineDP) As Polyline

            ' A Nothing package gives back Nothing, not an empty polyline.
            If (Nothing Is dp) Then
                Return Nothing
            End If

            Dim result As New List(Of Point3)
            For Each pointDP In dp.Points
                result.Add(Point3DP.LoadFromDataPackage(pointDP))
            Next

            Return New Polyline(result)

        End Function


End Class

End Namespace
