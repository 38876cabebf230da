Imports ZaltaLor.Common.Math.Geometry

''' <summary>
''' Meshes the tests build.
''' </summary>
Friend Module TestMeshes

  ' A closed box from x0 to x1, y0 to y1 and z0 to z1, its faces wound outwards.
  Function Box(x0 As Double, x1 As Double, y0 As Double, y1 As Double, z0 As Double, z1 As Double) As Mesh
    Dim points As New List(Of Point3) From {
      New Point3(x0, y0, z0), New Point3(x1, y0, z0), New Point3(x1, y1, z0), New Point3(x0, y1, z0),
      New Point3(x0, y0, z1), New Point3(x1, y0, z1), New Point3(x1, y1, z1), New Point3(x0, y1, z1)}
    Dim faces As Integer(,) = {{0, 2, 1}, {0, 3, 2}, {4, 5, 6}, {4, 6, 7}, {0, 1, 5}, {0, 5, 4},
                               {3, 7, 6}, {3, 6, 2}, {0, 4, 7}, {0, 7, 3}, {1, 2, 6}, {1, 6, 5}}
    Dim triangles As New List(Of TrianglePointIndexSet)
    For i As Integer = 0 To 11
      triangles.Add(New TrianglePointIndexSet(faces(i, 0), faces(i, 1), faces(i, 2)))
    Next
    Return New Mesh(points, triangles)
  End Function
End Module
