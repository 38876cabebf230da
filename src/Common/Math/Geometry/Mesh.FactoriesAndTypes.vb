' Builds and transforms Mesh instances and defines small helper types for mesh algorithms.
' testMesh assembles a fixed scene of separate triangles, each with three points of its own.
' ExtrudePolylineF places a 2D polyline on a front plane and a scaled copy on a parallel back
' plane, joins them with side triangles, adds caps from meshBoundaryPath and merges everything
' through CombineMeshes. The shared getSegments slices each mesh against one plane in parallel,
' then joins the results in input order. Nested types cover octree nodes, eight-way box
' subdivision, an undirected edge key and a linked node.
Imports System.Threading.Tasks
Imports VertexKey = System.Int32

Namespace Common.Math.Geometry
Partial Public Class Mesh


  ''' <summary>
  ''' Produces 74 triangles over 222 points: 12 from the first outer pass, 20 from the second, 6
  ''' single triangles near y = 8, 24 in the grid and 12 from the last three loops. No point is
  ''' shared, so counter always holds the index of the next point to be added.
  ''' </summary>
  Public Shared Function testMesh() As Mesh
    'create points and triangleindexsets
    Dim counter As Integer
    Dim triangles As New List(Of TrianglePointIndexSet)
    Dim points As New List(Of Point3)
    ' With z = 0 the j values -2 and 2 are skipped, so that pass adds 3 columns of 4 triangles;
    ' with z = 1 all 5 columns are added.
    For z As Integer = 0 To 1
      For j As Integer = -2 To 2
        If z = 0 And (j = -2 Or j = 2) Then GoTo nextjLoop 'leave a gap for the ends on the first outer loop
        ' For j = 1 and z = 0 this triangle is (4,0,-1), (8,0,-1), (6,0,2), upright in the plane y
        ' = 0; the next triangle lies flat and spans y from -1 to 2, crossing it.
        points.Add(New Point3(6 * j + -2, 0 + 24 * z, -1))
        points.Add(New Point3(6 * j + 2, 0 + 24 * z, -1))
        points.Add(New Point3(6 * j + 0, 0 + 24 * z, 2))
        triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
        counter += 3

        points.Add(New Point3(5 * j + -2, -1 + 24 * z, 0 - z))
        points.Add(New Point3(5 * j + 2, -1 + 24 * z, 0 - z))
        points.Add(New Point3(5 * j + 0, 2 + 24 * z, 0 - z))
        triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
        counter += 3

        points.Add(New Point3(6 * j + -2, 0 + 24 * z - 8, -1))
        points.Add(New Point3(6 * j + 2, 0 + 24 * z - 8, -1))
        points.Add(New Point3(6 * j + 0, 0 + 24 * z - 8, 2))
        triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
        counter += 3

        points.Add(New Point3(5 * j + -1, 0 + 24 * z - 8, 0 - z))
        points.Add(New Point3(5 * j + 1, 0 + 24 * z - 8, 0 - z))
        points.Add(New Point3(5 * j + 0, 0 + 24 * z + -6, 0 - z))
        triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
        counter += 3
nextjLoop:
      Next
    Next

    ' Three pairs, each an upright triangle in y = 8 and a flat one in z = 0 reaching from y = 7
    ' to 10.
    points.Add(New Point3(-2, 8, -1))
    points.Add(New Point3(2, 8, -1))
    points.Add(New Point3(0, 8, 2))
    triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
    counter += 3

    points.Add(New Point3(-1, 7, 0))
    points.Add(New Point3(1, 7, 0))
    points.Add(New Point3(0, 10, 0))
    triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
    counter += 3

    points.Add(New Point3(-8, 8, -1))
    points.Add(New Point3(-4, 8, -1))
    points.Add(New Point3(-6, 8, 2))
    triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
    counter += 3

    points.Add(New Point3(-5, 7, 0))
    points.Add(New Point3(-7, 7, 0))
    points.Add(New Point3(-6, 10, 0))
    triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
    counter += 3

    points.Add(New Point3(4, 8, 0))
    points.Add(New Point3(8, 8, 0))
    points.Add(New Point3(6, 8, 2))
    triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
    counter += 3

    points.Add(New Point3(7, 7, 0))
    points.Add(New Point3(5, 7, 0))
    points.Add(New Point3(6, 10, 0))
    triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
    counter += 3

    ' A 3 by 4 grid shifted 24 toward negative x; each cell has an upright triangle in the plane y
    ' = 6 * row and a flat one at z = row, so the flat ones sit at heights -1, 0 and 1.
    For row As Integer = -1 To 1
      For col As Integer = -1 To 2
        points.Add(New Point3(6 * col + -2 - 24, 6 * row, -1))
        points.Add(New Point3(6 * col + 2 - 24, 6 * row, -1))
        points.Add(New Point3(6 * col + 0 - 24, 6 * row, 3))
        triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
        counter += 3
        ' The last column uses a narrower flat triangle, x from 5 * 2 + 1 - 24 = -13 to -11 and y
        ' within 1 of the row line instead of 2.
        If col <> 2 Then
          points.Add(New Point3(5 * col + -2 - 24, 6 * row, 0 + row))
          points.Add(New Point3(5 * col + 2 - 24, -2 + 6 * row, 0 + row))
          points.Add(New Point3(5 * col + 2 - 24, 2 + 6 * row, 0 + row))
          triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
          counter += 3
        Else
          points.Add(New Point3(5 * col + 1 - 24, 6 * row, 0 + row))
          points.Add(New Point3(5 * col + 3 - 24, -1 + 6 * row, 0 + row))
          points.Add(New Point3(5 * col + 3 - 24, 1 + 6 * row, 0 + row))
          triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
          counter += 3
        End If
      Next
    Next

    ' Each of these three loops adds, for y = 0 and y = 6, an upright triangle plus a small flat
    ' one at z = 0 whose x moves by one unit between the two passes.
    For slope As Integer = 0 To 1
      points.Add(New Point3(-38, 6 * slope, -1.0))
      points.Add(New Point3(-34, 6 * slope, -1.0))
      points.Add(New Point3(-36, 6 * slope, 3.0))
      triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
      counter += 3
      points.Add(New Point3(-12.5 - slope - 24, 6 * slope, 0.0))
      points.Add(New Point3(-10.5 - slope - 24, 6 * slope - 1, 0.0))
      points.Add(New Point3(-10.5 - slope - 24, 6 * slope + 1, 0.0))
      triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
      counter += 3
    Next slope

    For stair As Integer = 0 To 1
      points.Add(New Point3(-44, 6 * stair, -1.0))
      points.Add(New Point3(-40, 6 * stair, -1.0))
      points.Add(New Point3(-42, 6 * stair, 3.0))
      triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
      counter += 3
      points.Add(New Point3(-16.5 - stair - 24, 6 * stair, 0.0))
      points.Add(New Point3(-18.5 - stair - 24, 6 * stair - 1, 0.0))
      points.Add(New Point3(-18.5 - stair - 24, 6 * stair + 1, 0.0))
      triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
      counter += 3
    Next

    For slope As Integer = 0 To 1
      points.Add(New Point3(-46, 6 * slope, -1.0))
      points.Add(New Point3(-50, 6 * slope, -1.0))
      points.Add(New Point3(-48, 6 * slope, 3.0))
      triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
      counter += 3
      points.Add(New Point3(-22.5 - slope - 24, 6 * slope, 0.0))
      points.Add(New Point3(-24.5 - slope - 24, 6 * slope - 1, 0.0))
      points.Add(New Point3(-24.5 - slope - 24, 6 * slope + 1, 0.0))
      triangles.Add(New TrianglePointIndexSet(counter, counter + 1, counter + 2))
      counter += 3
    Next slope

    Return New Mesh(points, triangles)
  End Function

  ''' <summary>
  ''' draws edges for the intersected triangles, which may be useful for debugging but is not used for production 
  ''' </summary>
  Public Shared Function getSegments(plane As Plane3, meshes As IEnumerable(Of Mesh)) As List(Of LineSegment)
    Dim meshesarray = meshes.ToArray
    'step through arrays
    Dim Segments As New List(Of LineSegment)
    ' One slot per input mesh; each parallel iteration writes only its own slot, so no locking is
    ' needed and the output follows input order rather than completion order.
    Dim segmentsList() = New List(Of LineSegment)(meshes.Count - 1) {}

    '***************************************************************************************************
    'Using Parrallel loops, the code built to get the indexes is not thread safe.
    '''' For threading we will use a calculation from StackExchange titled: https://stackoverflow.com/q/14214284/11183237
    '''' We used a trial and error methodology to determine the best answer for this situation.
    Dim MaxDegreeOfParallelism = Convert.ToInt32(System.Math.Ceiling((Environment.ProcessorCount * 2) / 3))

    ' Two thirds of the processor count, rounded up: 8 processors allow ceil(16 / 3) = 6 workers,
    ' and 1 processor still allows 1.
    Dim parallelOptions As ParallelOptions = New ParallelOptions() With {
       .MaxDegreeOfParallelism = MaxDegreeOfParallelism
    }

    Parallel.For(0, meshesarray.Count, parallelOptions, Sub(iterator)
                                                          Dim aMesh As Mesh = meshes(iterator)

                                                          Dim SegmentsTemp = aMesh.getSegments(plane)
                                                          segmentsList(iterator) = SegmentsTemp 'Set the Lists
                                                        End Sub)

    '***************************************************************************************************

    '***************************************************************************************************
    ' Throw Items in order at the end
    For Each segmentListItem In segmentsList
      'For Loops are faster than list.Add()
      If segmentsList.Count > 0 Then
        Segments.AddRange(segmentListItem)
      End If
    Next
    '***************************************************************************************************

    Return Segments
  End Function

  ''' <summary>
  ''' Returns Nothing for a null polyline. Front points use the polyline coordinates as they are;
  ''' back points are first multiplied by scale about the 2D origin, so scale 0.5 turns (4, 2) into
  ''' (2, 1), and are then placed on a plane moved length along direction with the same normal.
  ''' </summary>
  Public Shared Function ExtrudePolylineF(polyline As PolylineF, length As Double, front_plane As CoordinatePlane3, direction As Vector3, scale As Single) As Mesh
    If polyline Is Nothing Then
      Return Nothing
    End If

    Dim back_plane As New CoordinatePlane3(front_plane.origin + length * direction, front_plane.normal)

    Dim frontside_points As New List(Of Point3)
    For Each pt As PointF In polyline.Points
      frontside_points.Add(front_plane.getPointAt(pt.X, pt.Y))
    Next
    Dim backside_points As New List(Of Point3)
    Dim pointsarray As PointF() = polyline.Points.ToArray
    ' The matrix only scales, and TransformPoints rewrites pointsarray in place; pointsarray comes
    ' from ToArray, so the polyline's own points keep their values.
    Using m As New System.Drawing.Drawing2D.Matrix(scale, 0, 0, scale, 0, 0)
      m.TransformPoints(pointsarray)
    End Using
    For Each pt As PointF In pointsarray
      backside_points.Add(back_plane.getPointAt(pt.X, pt.Y))
    Next

    Dim allpoints As New List(Of Point3)
    allpoints.AddRange(frontside_points)
    allpoints.AddRange(backside_points)

    ' Each back point sits Pointssize places after its front partner, since both lists hold one
    ' entry per polyline point and the back list is appended after the front one.
    Dim Pointssize As Integer = backside_points.Count
    Dim allTriangles As New List(Of TrianglePointIndexSet)
    Dim size As Integer = frontside_points.Count - 2
    ' For n points i runs 0 to n - 2, adding two triangles per gap, 2(n - 1) in all; with n = 4, i
    ' = 0 gives (0, 4, 5) and (0, 5, 1). The last point is not joined back to the first, and fewer
    ' than two points give no side triangles.
    For i As Integer = 0 To size
      Dim t1 As New TrianglePointIndexSet(i, i + Pointssize, i + 1 + Pointssize)
      Dim t2 As New TrianglePointIndexSet(i, i + 1 + Pointssize, i + 1)

      allTriangles.Add(t1)
      allTriangles.Add(t2)
    Next

    Dim extrudedMesh As New Mesh(allpoints, allTriangles)
    Dim startcap As Mesh = meshBoundaryPath(frontside_points)

    Dim endcap As Mesh = meshBoundaryPath(backside_points)

    Return CombineMeshes(New List(Of Mesh)({extrudedMesh, startcap, endcap}))

  End Function

  ''' <summary>
  ''' The clone gets new point and triangle lists and the same ImportedColor and Tag, so adding or
  ''' removing entries on one mesh leaves the other's lists unchanged.
  ''' </summary>
  Public Overridable Function Clone() As Mesh
    Dim clonedTriangles As New List(Of TrianglePointIndexSet)
    Dim clonedPoints As New List(Of Point3)
    triangleIndices.ToList.ForEach(Sub(triangle) clonedTriangles.Add(triangle))
    points.ToList.ForEach(Sub(point) clonedPoints.Add(point))
    Return New Mesh(clonedPoints, clonedTriangles) With {.ImportedColor = ImportedColor, .Tag = Tag}
  End Function

  '' Experimental code. Make sure last node's NextNode is null when done, to reduce chance of memory leaks.
  Class DoublyLinkedListNode(Of T)

    ' Links to nodes on either side of this one
    Property NextNode As DoublyLinkedListNode(Of T)
    Property PreviousNode As DoublyLinkedListNode(Of T)

    ' Value stored by node
    Public ReadOnly Property Value As T

    Public Sub New(value As T)
      Me.Value = value
    End Sub

    ' Insert in between this node and the given one
    Public Sub Connect(other As DoublyLinkedListNode(Of T))
      ' NextNode is filled when empty, otherwise PreviousNode, and the same is done on other, so
      ' which slot holds a link depends on which was free, not on list direction; a node already
      ' holding both links has PreviousNode replaced.
      If (Me.NextNode Is Nothing) Then
        Me.NextNode = other
      Else
        Me.PreviousNode = other
      End If
      ' this is the tricky bit if for cases where this is an edge node
      If (other.NextNode Is Nothing) Then
        other.NextNode = Me
      Else
        other.PreviousNode = Me
      End If
    End Sub
  End Class ' DoublyLinkedListNode

  Private Class OctreeNode
    Public children() As OctreeNode
    Public triangles As List(Of TrianglePointIndexSet)
  End Class

  ''' <summary>
  ''' Axis-aligned box with each axis midpoint stored. getSubCube reads i as bits: bit 0 picks the x
  ''' half, bit 1 the y half, bit 2 the z half, 0 meaning lower; i = 5 (binary 101) gives x from xc
  ''' to xmax, y from ymin to yc and z from zc to zmax, and i = 0 to 7 covers all eight octants.
  ''' </summary>
  Private Structure octreebound
    Dim xmin, xc, xmax As Double
    Dim ymin, yc, ymax As Double
    Dim zmin, zc, zmax As Double

    Sub New(xmin As Double, xmax As Double, ymin As Double, ymax As Double, zmin As Double, zmax As Double)
      Me.xmin = xmin

      xc = (xmin + xmax) / 2
      Me.xmax = xmax
      Me.ymin = ymin
      yc = (ymin + ymax) / 2
      Me.ymax = ymax
      Me.zmin = zmin
      zc = (zmin + zmax) / 2
      Me.zmax = zmax
    End Sub

    ''' <summary>
    ''' Creates a smaller cube out of the larger cube 
    ''' </summary>
    Public Function getSubCube(i As Integer) As octreebound
      'cube 0 is the bottom left corner
      '     meaning cube0  is xmin, xc,ymin, yc, zmin, zc

      'x values always count 01010101 the x values
      Return New octreebound(
       {xmin, xc}(i Mod 2),
       {xc, xmax}(i Mod 2),
       {ymin, yc}((i \ 2) Mod 2),
       {yc, ymax}((i \ 2) Mod 2),
       {zmin, zc}((i \ 4) Mod 2),
       {zc, zmax}((i \ 4) Mod 2))
    End Function

  End Structure

  Private Structure octreeBoundwithIndex
    Dim abstractTriangle As Mesh.ITriangleForPoints
    Dim i1 As Integer, i2 As Integer, i3 As Integer

    ''' <summary>
    ''' This constructor leaves i1, i2 and i3 at 0.
    ''' </summary>
    Public Sub New(trianglePointIndexSet As Mesh.ITriangleForPoints)
      abstractTriangle = trianglePointIndexSet
    End Sub

    Public Sub New(trianglePointIndexSet As Mesh.ITriangleForPoints, i1 As Integer, i2 As Integer, i3 As Integer)
      abstractTriangle = trianglePointIndexSet
      Me.i1 = i1
      Me.i2 = i2
      Me.i3 = i3
    End Sub
  End Structure

  Private Class Edge
    Private vertex1 As VertexKey
    Private vertex2 As VertexKey

    Public Sub New(startIndex As Integer, endIndex As Integer)
      vertex1 = startIndex
      vertex2 = endIndex
    End Sub

    Public Function StartIndex() As Integer
      Return vertex1
    End Function

    Public Function EndIndex() As Integer
      Return vertex2
    End Function

    ''' <summary>
    ''' Vertex order is ignored, so Edge(1, 2) equals Edge(2, 1).
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
      If Not TypeOf obj Is Edge Then
        Return False
      End If
      Dim other As Edge = CType(obj, Edge)
      If (vertex1.Equals(other.vertex1) AndAlso vertex2.Equals(other.vertex2)) OrElse (vertex1.Equals(other.vertex2) AndAlso vertex2.Equals(other.vertex1)) Then
        Return True
      Else
        Return False
      End If
    End Function

    ''' <summary>
    ''' XOR ignores order just as Equals does, so Edge(1, 2) and Edge(2, 1) both hash to 1 Xor 2 =
    ''' 3.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return vertex1.GetHashCode() Xor vertex2.GetHashCode()
    End Function
  End Class

  Public Class IntersectionIntervalNotFoundException
    Inherits Exception

    Public Sub New(message As String)
      MyBase.New(message)
    End Sub
  End Class
End Class
End Namespace
