' Analyses and rebuilds the connectivity of a triangle mesh stored as a point list (_points) and
' corner-index triples (_triangleIndices). A map from each edge key to the triangles using it
' drives two things: sorting edges into interior, boundary and nonmanifold segments, and the flood
' fill that splits the mesh into connected surfaces. The cleanup methods return new meshes with
' coincident points welded or triangles with repeated corners dropped. FaceMerge pairs nearby
' vertices of two meshes by walking their edges in step, moves each pair to its midpoint and welds
' the joined result, while CombineMeshes concatenates meshes by shifting triangle indices past the
' points already added.
Imports ZaltaLor.Common.Math.LinearAlgebra
Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Math
Imports PointIndexSet = ZaltaLor.Common.Math.Geometry.EdgeIndexSet

Namespace Common.Math.Geometry
Partial Public Class Mesh

#Region "Properties and storage"
#End Region

#Region "Manifold edges, boundaries, nonmanifold edges"
    ''' <summary>
    ''' Builds the edge-to-triangles map used by the edge queries and by surfaces(). Each triangle
    ''' contributes the keys of its three sides, formed from consecutive corners (P1-P2, P2-P3,
    ''' P3-P1), and appends its own index to each key's list, so a list's length is how many
    ''' triangles use that edge.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function createEdgeDictionary() As Dictionary(Of PointIndexSet, List(Of Integer))
        Dim edges As New Dictionary(Of PointIndexSet, List(Of Integer))

        For triangleIndex As Integer = 0 To _triangleIndices.Count - 1
            Dim triangle As TrianglePointIndexSet = _triangleIndices(triangleIndex)

            Dim triangleVertices As Integer() = New Integer() {triangle.P1, triangle.P2, triangle.P3}

            For i As Integer = 0 To 2
                Dim indexPair As New PointIndexSet(triangleVertices(i), triangleVertices((i + 1) Mod 3))
                ' The list is created the first time an edge key is seen, so every key in the
                ' result has at least one triangle.
                If Not edges.ContainsKey(indexPair) Then edges.Add(indexPair, New List(Of Integer))
                edges(indexPair).Add(triangleIndex)
            Next
        Next

        Return edges
    End Function
    ''' <summary>
    ''' Returns one two-point segment per edge used by exactly two triangles, the interior edges of
    ''' a well-formed surface. Segments are not chained into longer paths, and their order follows
    ''' the dictionary's enumeration.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function manifoldEdges() As List(Of PiecewiseLinearPath3)
        Dim curves As New List(Of PiecewiseLinearPath3)
        Dim edges As Dictionary(Of PointIndexSet, List(Of Integer)) = createEdgeDictionary()

        For Each edge As KeyValuePair(Of PointIndexSet, List(Of Integer)) In edges
            If edge.Value.Count() = 2 Then
                curves.Add(
                    New PiecewiseLinearPath3(
                        New Point3() {
                            _points(edge.Key.I0),
                            _points(edge.Key.I1)
                        }
                    )
                )
            End If
        Next

        Return curves
    End Function
    ''' <summary>
    ''' Boundary edges are those used by a single triangle: a lone triangle yields its three sides,
    ''' while a surface whose every edge is shared yields an empty list.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function manifoldBoundaries() As List(Of PiecewiseLinearPath3)
        Dim curves As New List(Of PiecewiseLinearPath3)
        Dim edges As Dictionary(Of PointIndexSet, List(Of Integer)) = createEdgeDictionary()

        For Each edge As KeyValuePair(Of PointIndexSet, List(Of Integer)) In edges
            If edge.Value.Count() = 1 Then
                curves.Add(
                    New PiecewiseLinearPath3(
                        New Point3() {
                            _points(edge.Key.I0),
                            _points(edge.Key.I1)
                        }
                    )
                )
            End If
        Next

        Return curves
    End Function
    ''' <summary>
    ''' Edges shared by three or more triangles, where several sheets meet along one edge, each
    ''' returned as a two-point segment.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function nonManifoldEdges() As List(Of PiecewiseLinearPath3)
        Dim curves As New List(Of PiecewiseLinearPath3)
        Dim edges As Dictionary(Of PointIndexSet, List(Of Integer)) = createEdgeDictionary()

        For Each edge As KeyValuePair(Of PointIndexSet, List(Of Integer)) In edges
            If edge.Value.Count() > 2 Then
                curves.Add(
                    New PiecewiseLinearPath3(
                        New Point3() {
                            _points(edge.Key.I0),
                            _points(edge.Key.I1)
                        }
                    )
                )
            End If
        Next

        Return curves
    End Function
#End Region

#Region "Pick apart a mesh into its surfaces"
    ''' <summary>
    ''' Splits the triangles into groups connected across edges shared by exactly two triangles,
    ''' using a breadth-first flood fill started from each triangle not yet visited. Edges used by
    ''' one triangle, or by more than two, are never crossed, so sheets meeting only along a
    ''' nonmanifold edge come out as separate meshes. Each result reuses the full point list with a
    ''' subset of triangles, so its indices need no renumbering.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function surfaces() As Mesh()
        Dim result As New List(Of Mesh)

        Dim edges As Dictionary(Of PointIndexSet, List(Of Integer)) = createEdgeDictionary()

        ' One flag per triangle, shared across all fills, so each triangle lands in exactly one
        ' result.
        Dim visited(_triangleIndices.Count - 1) As Boolean

        Dim count As Integer = _triangleIndices.Count - 1

        For startIndex As Integer = 0 To count
            If visited(startIndex) Then Continue For

            Dim hasBoundary As Boolean = False
            Dim patchIndices As New List(Of Integer)
            Dim triangleIndexQueue As New Queue(Of Integer)

            triangleIndexQueue.Enqueue(startIndex)

            Do While triangleIndexQueue.Count() > 0
                Dim currentIndex As Integer = triangleIndexQueue.Dequeue()
                ' A triangle can be enqueued from more than one neighbour before it is dequeued,
                ' so the visited check is repeated here and not only at the start index.
                If visited(currentIndex) Then Continue Do

                visited(currentIndex) = True
                patchIndices.Add(currentIndex)

                Dim currentTriangle As TrianglePointIndexSet = _triangleIndices(currentIndex)

                ' This loop body runs once, over the current triangle's three corners.
                For Each edgeVertexIndices As Integer() In {
                New Integer() {
                    currentTriangle.P1,
                    currentTriangle.P2,
                    currentTriangle.P3
                }
            }
                    For i As Integer = 0 To 2
                        Dim edgeIndexTuple As New PointIndexSet(edgeVertexIndices(i), edgeVertexIndices((i + 1) Mod 3))
                        ' The key always exists because createEdgeDictionary built it from these
                        ' same triangles with the same corner order.
                        Dim edgeTriangleIndices As List(Of Integer) = edges(edgeIndexTuple)

                        Select Case edgeTriangleIndices.Count()
                            Case 1
                                hasBoundary = True
                            Case 2
                                ' With exactly two users, the entry that is not the current
                                ' triangle is the neighbour across this edge.
                                If edgeTriangleIndices(0) = currentIndex Then
                                    triangleIndexQueue.Enqueue(edgeTriangleIndices(1))
                                Else
                                    triangleIndexQueue.Enqueue(edgeTriangleIndices(0))
                                End If
                        End Select
                    Next

                Next
            Loop

            'create mesh from these indices
            Dim newTriangles As New List(Of TrianglePointIndexSet)

            For Each index As Integer In patchIndices
                newTriangles.Add(_triangleIndices(index))
            Next

            ' Points that no triangle in this patch uses are still carried along in the new mesh.
            result.Add(New Mesh(_points, newTriangles))
        Next

        Return result.ToArray()
    End Function
#End Region

#Region "Weld coincident vertices together, remove degenerate triangles"
    ''' <summary>
    ''' Keeps the first occurrence of each equal Point3 and maps every later copy onto it. For
    ''' points A, B, A the new list is A, B and indexMap is 0→0, 1→1, 2→0, so a triangle (0, 1, 2)
    ''' becomes (0, 1, 0). Welding can therefore create triangles with repeated corners, which
    ''' withDegenerateTrianglesRemoved drops.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function withDuplicatePointsRemoved() As Mesh
        Dim pointMap As New Dictionary(Of Point3, Integer)
        Dim indexMap As New Dictionary(Of Integer, Integer)

        Dim newPoints As New List(Of Point3)

        Dim newIndex As Integer = 0
        For i As Integer = 0 To _points.Count - 1
            Dim p As Point3 = _points(i)

            If pointMap.ContainsKey(p) Then
                ' A repeated point takes the new index already assigned to its first occurrence,
                ' so no new point is added.
                indexMap.Add(i, pointMap(p))
            Else
                newPoints.Add(p)
                indexMap.Add(i, newIndex)
                pointMap.Add(p, newIndex)
                newIndex += 1
            End If
        Next

        Dim newTriangles As New List(Of TrianglePointIndexSet)

        ' Triangles keep their order and count; only their corner indices are rewritten through
        ' indexMap.
        For Each triangle As TrianglePointIndexSet In _triangleIndices
            newTriangles.Add(
                New TrianglePointIndexSet(
                    indexMap(triangle.P1),
                    indexMap(triangle.P2),
                    indexMap(triangle.P3)
                )
            )
        Next

        Dim newMesh As New Mesh(newPoints, newTriangles)

        Return newMesh
    End Function
    ''' <summary>
    ''' Drops triangles that repeat a corner index; geometric coincidence is not checked. Points are
    ''' left untouched, so the remaining indices stay valid.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function withDegenerateTrianglesRemoved() As Mesh
        Dim newTriangles As List(Of TrianglePointIndexSet)

        newTriangles = New List(Of TrianglePointIndexSet)(_triangleIndices)
        newTriangles.RemoveAll(
            Function(ByVal triangle As TrianglePointIndexSet) As Boolean
                Return triangle.P1 = triangle.P2 OrElse
                       triangle.P1 = triangle.P3 OrElse
                       triangle.P2 = triangle.P3
            End Function
        )

        Dim newMesh As New Mesh(_points, newTriangles)

        Return newMesh
    End Function
#End Region

#Region "Merge mesh faces"
    ''' <summary>
    ''' Joins two meshes along a seam of nearby vertices. It first finds the closest vertex pair by
    ''' comparing every point of mesh1 with every point of mesh2, then walks outward along mesh1's
    ''' edges from that seed. Each mesh1 neighbour is matched to the closest unused neighbour of the
    ''' partner vertex in mesh2. Matched pairs are moved to their midpoints, the point and triangle
    ''' lists are concatenated, and the result is welded.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function FaceMerge(ByVal mesh1 As Mesh, ByVal mesh2 As Mesh) As Mesh
        Dim maxMergeEdgeLength As Double = 0.1
        Dim forcedMerge As Boolean

        'find shortest edge between meshes
        Dim shortestLength As Double = Double.PositiveInfinity
        Dim shortestMesh1NearestIndex As Integer
        Dim shortestMesh2NearestIndex As Integer

        For i As Integer = 0 To mesh1._points.Count - 1
            Dim point As Point3 = mesh1.points(i)
            For j As Integer = 0 To mesh2.points.Count - 1
                Dim attemptLength As Double = point.distanceTo(mesh2.points(j))

                If attemptLength < shortestLength Then
                    shortestLength = attemptLength
                    shortestMesh1NearestIndex = i
                    shortestMesh2NearestIndex = j
                End If
            Next
        Next

        ' With the 0.1 limit, a closest pair at 0.1 still passes this check, but later pairs must
        ' be strictly under it.
        forcedMerge = shortestLength > maxMergeEdgeLength

        If forcedMerge Then Return Nothing

        'find overlapping edges and add them to a list.
        Dim queue As New Queue(Of Tuple(Of Integer, Integer))

        queue.Enqueue(New Tuple(Of Integer, Integer)(shortestMesh1NearestIndex, shortestMesh2NearestIndex))

        ' These two lists are filled in step, so entry i of each forms a matched pair; the seed
        ' pair is entry 0.
        Dim meshOneVerticesDone As New List(Of Integer)(New Integer() {shortestMesh1NearestIndex})
        Dim meshTwoVerticesDone As New List(Of Integer)(New Integer() {shortestMesh2NearestIndex})

        Dim EdgesMesh1 As New HashSet(Of PointIndexSet)
        Dim EdgesMesh2 As New HashSet(Of PointIndexSet)

        ' Per-point edge sets let the walk step from a vertex to its neighbours without scanning
        ' all triangles.
        Dim mesh1Edges As Dictionary(Of Integer, HashSet(Of PointIndexSet)) = mesh1.createPointEdgeLookupTable()
        Dim mesh2Edges As Dictionary(Of Integer, HashSet(Of PointIndexSet)) = mesh2.createPointEdgeLookupTable()


        Do Until queue.Count = 0
            Dim pointPair As Tuple(Of Integer, Integer) = queue.Dequeue
            Dim mesh1PointIndex As Integer = pointPair.Item1
            Dim mesh2PointIndex As Integer = pointPair.Item2

            ' Points not used by any triangle have no entry in the lookup and cannot extend the
            ' walk.
            If mesh1Edges.ContainsKey(mesh1PointIndex) Then
                For Each edge As PointIndexSet In mesh1Edges(mesh1PointIndex)
                    Dim newMesh1PointIndex As Integer = edge.Other(mesh1PointIndex)
                    If meshOneVerticesDone.Contains(newMesh1PointIndex) Then Continue For

                    ' shortestLength is reused as the running minimum for this neighbour; if no
                    ' unused mesh2 neighbour exists it stays infinite and the pair is rejected.
                    shortestLength = Double.PositiveInfinity
                    Dim newMesh2PointIndex As Integer = 0
                    If mesh2Edges.ContainsKey(mesh2PointIndex) Then
                        For Each edge2 As PointIndexSet In mesh2Edges(mesh2PointIndex)
                            Dim mesh2PointIndexTemp As Integer = edge2.Other(mesh2PointIndex)
                            If meshTwoVerticesDone.Contains(mesh2PointIndexTemp) Then Continue For
                            Dim edgeLengthBetweenMeshes As Double = mesh1._points(newMesh1PointIndex).distanceTo(mesh2._points(mesh2PointIndexTemp))
                            If edgeLengthBetweenMeshes < shortestLength Then
                                shortestLength = edgeLengthBetweenMeshes
                                newMesh2PointIndex = mesh2PointIndexTemp
                            End If
                        Next
                    End If
                    ' An accepted pair is marked done on both sides and queued, so the walk
                    ' continues from it in both meshes.
                    If shortestLength < maxMergeEdgeLength Then
                        EdgesMesh1.Add(New PointIndexSet(mesh1PointIndex, newMesh1PointIndex))
                        EdgesMesh2.Add(New PointIndexSet(mesh2PointIndex, newMesh2PointIndex))
                        meshOneVerticesDone.Add(newMesh1PointIndex)
                        meshTwoVerticesDone.Add(newMesh2PointIndex)
                        queue.Enqueue(New Tuple(Of Integer, Integer)(newMesh1PointIndex, newMesh2PointIndex))
                    End If
                Next
            End If
        Loop

        'create a single mesh with all the vertices
        Dim vertices As New List(Of Point3)(mesh1._points)
        ' mesh2 points are appended after mesh1 points, so mesh2 index k becomes k + vertCount in
        ' the joined list.
        Dim vertCount As Integer = vertices.Count
        vertices.AddRange(mesh2._points)

        'this averaging of edge vertices is admittedly a bit ugly.
        'first, images sometimes aren't perfectly aligned so averaging distorts the face and the neighboring edges
        'second, I don't consider neighboring verts in the mesh for smoothing.

        For i As Integer = 0 To meshOneVerticesDone.Count - 1
            Dim newPoint As Point3
            ' The same midpoint value is written into both copies, so the weld step at the end
            ' sees them as equal points and merges them into one.
            newPoint = Point3.midpoint(mesh1._points(meshOneVerticesDone(i)), mesh2._points(meshTwoVerticesDone(i)))
            vertices(meshOneVerticesDone(i)) = newPoint
            vertices(meshTwoVerticesDone(i) + vertCount) = newPoint

        Next

        'create a complete list of triangles
        Dim triangles As New List(Of TrianglePointIndexSet)(mesh1._triangleIndices)

        ' Triangles of mesh2 are shifted by the offset: with four mesh1 points, triangle (0, 1, 2)
        ' becomes (4, 5, 6).
        For Each triangle As TrianglePointIndexSet In mesh2._triangleIndices
            triangles.Add(
                New TrianglePointIndexSet(
                    triangle.P1 + vertCount,
                    triangle.P2 + vertCount,
                    triangle.P3 + vertCount
                )
            )
        Next

        'create a new mesh, then weld its duplicate points

        Dim resultMesh As New Mesh(vertices, triangles)
        ' Welding merges the paired copies, along with any other exactly equal points, which
        ' stitches the two meshes across the seam.
        Dim newMesh As Mesh = resultMesh.withDuplicatePointsRemoved

        Return newMesh
    End Function
#End Region

#Region "Combine Meshes"
    ''' <summary>
    ''' Concatenates meshes without welding, skipping Nothing entries; an empty sequence gives an
    ''' empty mesh. Each mesh's triangles are shifted by the number of points added before it: for
    ''' meshes of 3 and 5 points, the second is shifted by 3 and a third would be shifted by 8.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function CombineMeshes(ByVal meshes As IEnumerable(Of Mesh)) As Mesh
        Dim vertices As New List(Of Point3)
        Dim triangles As New List(Of TrianglePointIndexSet)
        Dim triOffset As Integer = 0
        For Each m As Mesh In meshes
            If m Is Nothing Then Continue For
            vertices.AddRange(m.points)
            For Each t As TrianglePointIndexSet In m.triangleIndices
                triangles.Add(
                New TrianglePointIndexSet(
                    t.P1 + triOffset,
                    t.P2 + triOffset,
                    t.P3 + triOffset
                )
            )
            Next
            ' The offset is updated after the triangles are added, since they must refer to the
            ' points added just before them.
            triOffset = vertices.Count
        Next
        Return New Mesh(vertices, triangles)
    End Function
#End Region

#Region "Point edge lookup"
    ''' <summary>
    ''' Maps each point index used by a triangle to the set of edges touching it, taken from that
    ''' triangle's three sides. A point shared by several triangles collects the edges of all of
    ''' them, and points used by no triangle get no entry.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function createPointEdgeLookupTable() As Dictionary(Of Integer, HashSet(Of PointIndexSet))
        Dim lookup As New Dictionary(Of Integer, HashSet(Of PointIndexSet))

        For Each triangle As TrianglePointIndexSet In _triangleIndices
            Dim edge12 As New PointIndexSet(triangle.P1, triangle.P2)
            Dim edge23 As New PointIndexSet(triangle.P2, triangle.P3)
            Dim edge31 As New PointIndexSet(triangle.P3, triangle.P1)

            ' Creates the empty sets first so the six additions below can index the lookup
            ' directly.
            For Each pointIndex As Integer In New Integer() {triangle.P1, triangle.P2, triangle.P3}
                If Not lookup.ContainsKey(pointIndex) Then lookup.Add(pointIndex, New HashSet(Of PointIndexSet))
            Next

            If Not lookup(triangle.P1).Contains(edge12) Then lookup(triangle.P1).Add(edge12)
            If Not lookup(triangle.P1).Contains(edge31) Then lookup(triangle.P1).Add(edge31)
            If Not lookup(triangle.P2).Contains(edge12) Then lookup(triangle.P2).Add(edge12)
            If Not lookup(triangle.P2).Contains(edge23) Then lookup(triangle.P2).Add(edge23)
            If Not lookup(triangle.P3).Contains(edge23) Then lookup(triangle.P3).Add(edge23)
            If Not lookup(triangle.P3).Contains(edge31) Then lookup(triangle.P3).Add(edge31)
        Next

        Return lookup
    End Function
#End Region

End Class
End Namespace
