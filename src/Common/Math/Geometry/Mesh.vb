' Finds and removes self-intersections of a triangle mesh held as a point array and triangles of
' point indexes. Both public entry points wrap the mesh in a cubic root cell and insert every
' triangle into an octree with CellSplitMeshInTriangleideCell. They then run CellProcessMesh and
' visit each triangle against the others that share its cells. findSelfIntersections collects
' intersection polylines, while withoutSelfIntersections gathers the pieces each triangle is cut
' into and builds a new Mesh from them; splitTriangleByTriangle holds the per-pair cutting logic,
' built on classifyTriangleAgainstPlane. Working data lives in Shared fields that each entry point
' resets at its start, so these steps must run in this order and one call must end before another
' starts.
Namespace Common.Math.Geometry
Partial Public Class Mesh

    ''' <summary>
    ''' Tolerance for the distance and interval comparisons below: a vertex closer than 1e-8 to a
    ''' plane counts as on it, and interval ends closer than this count as equal.
    ''' </summary>
    Public Const Epsilon As Double = 0.00000001

    ''' <summary>
    ''' Vertex coordinates; each TrianglePointIndexSet in _triangleIndices names three positions in
    ''' this array through P1, P2 and P3.
    ''' </summary>
    Protected _points() As Point3
    Protected _triangleIndices() As TrianglePointIndexSet

    ''' <summary>
    ''' The Shared fields below carry the working state of one findSelfIntersections or
    ''' withoutSelfIntersections call between the helper methods, so they belong to the class rather
    ''' than to one mesh; each entry point sets the ones it needs before use.
    ''' </summary>
    Private Shared splitNumber As Integer
    Private Shared intersectionPaths As List(Of PiecewiseLinearPath3)
    ''' <summary>
    ''' This and the two dictionaries after it are made fresh for each triangle in
    ''' withoutSelfIntersections, so their entries describe only the triangle currently being cut.
    ''' </summary>
    Private Shared ptIndexSetsToSplitPtIndexSets As Dictionary(Of TrianglePointIndexSet, TrianglePointIndexSet)
    Private Shared keyPtIndexesToPtIndexSets As Dictionary(Of EdgeIndexSet, TrianglePointIndexSet)
    ''' <summary>
    ''' Seeded with the three edges of the current triangle, each mapped to itself, before that
    ''' triangle is cut.
    ''' </summary>
    Private Shared ptIndexPairsToPairsToSplit As Dictionary(Of EdgeIndexSet, EdgeIndexSet)
    ''' <summary>
    ''' These two are created once per withoutSelfIntersections call and persist across all of its
    ''' triangles, unlike the per-triangle maps above; they are released only at the end of the
    ''' call.
    ''' </summary>
    Private Shared newIntersectPtIndexesToNewPtIndexSets As Dictionary(Of Tuple(Of EdgeIndexSet, TrianglePointIndexSet), Integer)
    Private Shared newIntersectPtIndexAndAngularNightbor As Dictionary(Of SubsequentIndeces, Integer)
    ''' <summary>
    ''' Working copy of the vertex list that starts equal to _points in the same order, so existing
    ''' indexes stay valid; classifyTriangleAgainstPlane and splitTriangleByTriangle read
    ''' coordinates from it rather than from _points.
    ''' </summary>
    Private Shared newPoints As List(Of Point3)
    ''' <summary>
    ''' Count of the original vertices, set in withoutSelfIntersections; it equals the index that
    ''' the first point appended to newPoints would receive.
    ''' </summary>
    Private Shared startPtInx As Integer
    ''' <summary>
    ''' Output triangles of withoutSelfIntersections, filled one source triangle at a time.
    ''' </summary>
    Private Shared newTriPtIndexSets As List(Of TrianglePointIndexSet)
    ''' <summary>
    ''' Pieces of the triangle currently being cut; it starts as a one-element list holding that
    ''' triangle.
    ''' </summary>
    Private Shared tempNewPtIndexSets As List(Of TrianglePointIndexSet)
    Private Shared splitPtIndexSets As HashSet(Of TrianglePointIndexSet)

    ''' <summary>
    ''' Reset to zero at the start of findSelfIntersections.
    ''' </summary>
    Private Shared critCnt As Integer

    ' get a PiecewiseLinearPath3 (i.e. polyline) surface intersection, vertex of this polyline is the intersection point

    Public Function findSelfIntersections() As List(Of PiecewiseLinearPath3)
        intersectionPaths = New List(Of PiecewiseLinearPath3)

        ' The copy keeps newPoints index-aligned with _points, since the helpers look up triangle
        ' vertices through newPoints.
        newPoints = New List(Of Point3)(Me._points)

        critCnt = 0

        ' The root cell is a cube whose side is the largest box extent, centred on the box.
        ' Example: a box from (0,0,0) to (4,2,1) gives dx=4, dy=2, dz=1, dxyz=4 and centre
        ' (2,1,0.5), so the cell spans x 0..4, y -1..3 and z -1.5..2.5 and encloses every vertex.
        Dim boundingBox As Tuple(Of Point3, Point3) = Point3ListExtensions.boundingBox(Me._points)

        Dim dx As Double = boundingBox.Item2.x - boundingBox.Item1.x
        Dim dy As Double = boundingBox.Item2.y - boundingBox.Item1.y
        Dim dz As Double = boundingBox.Item2.z - boundingBox.Item1.z
        Dim dxyz As Double = System.Linq.Enumerable.Max(New Double() {dx, dy, dz})

        Dim center As Point3 = Point3.midpoint(boundingBox.Item1, boundingBox.Item2)

        Dim rootCell As New octreebound(center.x - dxyz / 2, center.x + dxyz / 2, center.y - dxyz / 2, center.y + dxyz / 2, center.z - dxyz / 2, center.z + dxyz / 2)

        Dim rootNode As New OctreeNode()

        ' Reset before insertion so that the octree build starts from the same counter on each
        ' call.
        splitNumber = 1

        ' Cellularly divided mesh is prepared by sending in triangle vertex indexes one by one, in the algorithm CellSplitMeshInTriangleideCell() 
        ' method. In CellSplitMeshInTriangleideCell() it is checked whether the incoming triangle that is being divided exceeds the highest or 
        ' lowest border of the SubCell of the Cell that is being divided, and if it is divided into two SubCell, divided by the plane going through 
        ' the point of intersection.
        For Each triangleInx As TrianglePointIndexSet In Me._triangleIndices
            ' Depth 0 marks the root, so each triangle is placed starting from the whole cube.
            CellSplitMeshInTriangleideCell(triangleInx, rootNode, rootCell, 0)
        Next

        ' Check the cells and split the mesh testing intersection between triangles in the same SubCell
        CellProcessMesh(rootNode, rootCell)

        ' Compute self intersections with triangle by triangle intersection check
        For Each triangleInx As TrianglePointIndexSet In Me._triangleIndices
            ' Cleared for each triangle so that the set records only what is found for that
            ' triangle.
            splitPtIndexSets = New HashSet(Of TrianglePointIndexSet)

            CellIntersectWithOtherTrianglesInSameCells(triangleInx, rootNode, rootCell)
        Next

        ' Assigning to the function name first keeps the list as the result while the Shared field
        ' is released on the next line.
        findSelfIntersections = intersectionPaths

        intersectionPaths = Nothing

        Return findSelfIntersections
    End Function

    ''' <summary>
    ''' Builds and processes the octree over the mesh, the same steps the two entry points run, but
    ''' without the later per-triangle pass; it takes its cube from CellGetCell over points.
    ''' </summary>
    Private Sub CellMain()
        Dim cellBoundaryPoints As octreebound
        Dim redueOrReturnCellNode As OctreeNode

        splitNumber = 1

        cellBoundaryPoints = CellGetCell(points)

        redueOrReturnCellNode = New OctreeNode()

        For Each newTriPTIndexSet As TrianglePointIndexSet In Me._triangleIndices
            CellSplitMeshInTriangleideCell(newTriPTIndexSet, redueOrReturnCellNode, cellBoundaryPoints, 0)
        Next

        ' Check the cells and split the mesh testing intersection between
        ' triangles in the same Cell
        CellProcessMesh(redueOrReturnCellNode, cellBoundaryPoints)
    End Sub

    ''' <summary>
    ''' Builds the same cube that findSelfIntersections computes inline: its side equals the largest
    ''' extent of the points' bounding box and it is centred on the box midpoint, so it still has
    ''' volume for a flat mesh where one extent is zero.
    ''' </summary>
    Private Function CellGetCell(points As IEnumerable(Of Point3)) As octreebound
        Dim cellBoundaryPoints As octreebound
        Dim boundingBox As Tuple(Of Point3, Point3) = Point3ListExtensions.boundingBox(points)

        Dim dx As Double = boundingBox.Item2.x - boundingBox.Item1.x
        Dim dy As Double = boundingBox.Item2.y - boundingBox.Item1.y
        Dim dz As Double = boundingBox.Item2.z - boundingBox.Item1.z
        Dim dxyz As Double = System.Linq.Enumerable.Max(New Double() {dx, dy, dz})

        Dim center As Point3 = Point3.midpoint(boundingBox.Item1, boundingBox.Item2)

        cellBoundaryPoints = New octreebound(center.x - dxyz / 2, center.x + dxyz / 2, center.y - dxyz / 2, center.y + dxyz / 2, center.z - dxyz / 2, center.z + dxyz / 2)

        Return cellBoundaryPoints
    End Function

    ''' <summary>
    ''' Returns a new Mesh in which each triangle is replaced by the pieces it is cut into along its
    ''' intersections with triangles that share its octree cells. The vertex list of the result is
    ''' newPoints, which begins with the original vertices in their original order.
    ''' </summary>
    Public Function withoutSelfIntersections() As Mesh

        Dim cellBoundaryPoints As octreebound
        Dim highLevelCellNode As OctreeNode
        Dim mesh As Mesh

        newIntersectPtIndexesToNewPtIndexSets = New Dictionary(Of Tuple(Of EdgeIndexSet, TrianglePointIndexSet), Integer)

        newIntersectPtIndexAndAngularNightbor = New Dictionary(Of SubsequentIndeces, Integer)

        newPoints = New List(Of Point3)(Me._points)
        newTriPtIndexSets = New List(Of TrianglePointIndexSet)

        startPtInx = System.Linq.Enumerable.Count(Me._points)

        cellBoundaryPoints = CellGetCell(Me._points)

        highLevelCellNode = New OctreeNode()

        splitNumber = 1

        For Each triangleInx As TrianglePointIndexSet In Me._triangleIndices
            CellSplitMeshInTriangleideCell(triangleInx, highLevelCellNode, cellBoundaryPoints, 0)
        Next

        ' Check the cells and split the mesh testing intersection between triangles in the same SubCell
        CellProcessMesh(highLevelCellNode, cellBoundaryPoints)

        For Each triangleInx As TrianglePointIndexSet In Me._triangleIndices
            Dim vertexIndexes As Integer()
            Dim pairInx As Integer

            ' Made fresh per triangle, so lookups during one triangle's cut never see entries left
            ' over from the previous triangle.
            ptIndexSetsToSplitPtIndexSets = New Dictionary(Of TrianglePointIndexSet, TrianglePointIndexSet)()
            keyPtIndexesToPtIndexSets = New Dictionary(Of EdgeIndexSet, TrianglePointIndexSet)
            ptIndexPairsToPairsToSplit = New Dictionary(Of EdgeIndexSet, EdgeIndexSet)
            splitPtIndexSets = New HashSet(Of TrianglePointIndexSet)

            ' If no cut happens, the list still holds the triangle itself, so the triangle reaches
            ' the output unchanged.
            tempNewPtIndexSets = New List(Of TrianglePointIndexSet)(New TrianglePointIndexSet() {triangleInx})
            vertexIndexes = New Integer() {triangleInx.P1, triangleInx.P2, triangleInx.P3}
            ' Registers the three edges in cyclic order; for example, triangle (5,9,2) gives the
            ' edges (5,9), (9,2) and (2,5).
            For pairInx = 0 To 2
                Dim vertexPair1 As EdgeIndexSet = New EdgeIndexSet(vertexIndexes(pairInx), vertexIndexes((pairInx + 1) Mod 3))

                ' Dictionary.Add throws on a key that is already present, so an edge equal to one
                ' already stored is skipped instead of added.
                If ptIndexPairsToPairsToSplit.ContainsKey(vertexPair1) Then
                Else
                    Call ptIndexPairsToPairsToSplit.Add(vertexPair1, vertexPair1)
                End If
            Next

            ' If the split throws IntersectionIntervalNotFoundException, AddRange is skipped.
            ' The whole triangle, unsplit, then goes into the new mesh, and the loop
            ' goes on with the next triangle.
            Try
                CellSplitWithTrianglesInSameCells(triangleInx, highLevelCellNode, cellBoundaryPoints)

                ' Reached only when the split finished, so the output receives the pieces and not
                ' the original triangle.
                newTriPtIndexSets.AddRange(tempNewPtIndexSets)
            Catch ex As IntersectionIntervalNotFoundException
                newTriPtIndexSets.Add(triangleInx)
            End Try
        Next

        ' Releases the working maps once every triangle is done; newPoints and newTriPtIndexSets
        ' stay until the Mesh is built from them.
        splitPtIndexSets = Nothing
        ptIndexSetsToSplitPtIndexSets = Nothing
        ptIndexPairsToPairsToSplit = Nothing
        keyPtIndexesToPtIndexSets = Nothing
        newIntersectPtIndexesToNewPtIndexSets = Nothing
        newIntersectPtIndexAndAngularNightbor = Nothing

        ' The original triangle indexes still fit this point list because newPoints began as an
        ' in-order copy of _points.
        mesh = New Mesh(newPoints, newTriPtIndexSets)

        newPoints = Nothing
        newTriPtIndexSets = Nothing

        withoutSelfIntersections = mesh

    End Function

    ''' <summary>
    ''' Classifies a triangle against a plane by the signed distances of its vertices and returns
    ''' the vertices reordered so that callers can read their roles from index1 to index3. For
    ''' Crossing, index3 is the vertex alone on its side. For EdgeOnPlane, index1 and index2 form
    ''' the edge that lies on the plane. For VertexOnPlane, index3 is the vertex on the plane, and
    ''' index1 and index2 lie on opposite sides of it.
    ''' </summary>
    Private Function classifyTriangleAgainstPlane(ByVal triangle As TrianglePointIndexSet, ByVal plane As Plane3) As TrianglePlaneIntersection
        Dim point1 As Point3 = newPoints(triangle.P1)
        Dim point2 As Point3 = newPoints(triangle.P2)
        Dim point3 As Point3 = newPoints(triangle.P3)

        Dim distance1 As Double = plane.signedDistanceTo(point1)
        Dim distance2 As Double = plane.signedDistanceTo(point2)
        Dim distance3 As Double = plane.signedDistanceTo(point3)

        ' Distances below Epsilon in magnitude count as zero, so a vertex 5e-9 away from the plane
        ' is treated as lying on it.
        Dim onPlane1 As Boolean = System.Math.Abs(distance1) < Epsilon
        Dim onPlane2 As Boolean = System.Math.Abs(distance2) < Epsilon
        Dim onPlane3 As Boolean = System.Math.Abs(distance3) < Epsilon

        If onPlane1 AndAlso onPlane2 AndAlso onPlane3 Then
            Return New TrianglePlaneIntersection(TrianglePlaneRelation.Coplanar)
        End If

        If Not onPlane1 AndAlso Not onPlane2 AndAlso Not onPlane3 Then
            Dim above1 As Boolean = distance1 > 0
            Dim above2 As Boolean = distance2 > 0
            Dim above3 As Boolean = distance3 > 0

            ' All three vertices lie strictly on one side, so the plane misses the triangle.
            If (above1 AndAlso above2 AndAlso above3) OrElse (Not above1 AndAlso Not above2 AndAlso Not above3) Then
                Return New TrianglePlaneIntersection(TrianglePlaneRelation.NoIntersection)
            End If

            ' Finds the lone vertex and puts it last. Distances (0.5, -0.2, 0.3) give the above
            ' flags True, False, True; both Xor tests are true, so P2 is alone and the result is
            ' (P3, P1, P2).
            If above1 Xor above2 Then
                If above2 Xor above3 Then
                    Return New TrianglePlaneIntersection(TrianglePlaneRelation.Crossing, triangle.P3, triangle.P1, triangle.P2)
                End If
                Return New TrianglePlaneIntersection(TrianglePlaneRelation.Crossing, triangle.P2, triangle.P3, triangle.P1)
            End If
            Return New TrianglePlaneIntersection(TrianglePlaneRelation.Crossing, triangle.P1, triangle.P2, triangle.P3)
        End If

        ' From here at least one vertex is on the plane, but not all three. Two on-plane vertices
        ' give EdgeOnPlane, while a single one gives VertexOnPlane only when the other two lie on
        ' opposite sides.
        If onPlane1 Then
            If onPlane2 Then
                Return New TrianglePlaneIntersection(TrianglePlaneRelation.EdgeOnPlane, triangle.P1, triangle.P2, triangle.P3)
            End If
            If onPlane3 Then
                Return New TrianglePlaneIntersection(TrianglePlaneRelation.EdgeOnPlane, triangle.P3, triangle.P1, triangle.P2)
            End If
            ' A positive product means that both off-plane vertices are on the same side, so the
            ' triangle only touches the plane at P1 and is treated as not intersecting it.
            If distance2 * distance3 > 0 Then
                Return New TrianglePlaneIntersection(TrianglePlaneRelation.NoIntersection)
            End If
            Return New TrianglePlaneIntersection(TrianglePlaneRelation.VertexOnPlane, triangle.P2, triangle.P3, triangle.P1)
        End If

        If onPlane2 Then
            If onPlane3 Then
                Return New TrianglePlaneIntersection(TrianglePlaneRelation.EdgeOnPlane, triangle.P2, triangle.P3, triangle.P1)
            End If
            If distance1 * distance3 > 0 Then
                Return New TrianglePlaneIntersection(TrianglePlaneRelation.NoIntersection)
            End If
            Return New TrianglePlaneIntersection(TrianglePlaneRelation.VertexOnPlane, triangle.P3, triangle.P1, triangle.P2)
        End If

        If distance1 * distance2 > 0 Then
            Return New TrianglePlaneIntersection(TrianglePlaneRelation.NoIntersection)
        End If
        Return New TrianglePlaneIntersection(TrianglePlaneRelation.VertexOnPlane, triangle.P1, triangle.P2, triangle.P3)
    End Function

    ''' <summary>
    ''' Cuts triangleB along the segment it shares with triangleA and returns the pieces. It returns
    ''' Nothing when the two do not overlap, are coplanar, or share only a part that runs along an
    ''' edge of B lying in A's plane. Each triangle's crossing with the other's plane gives a
    ''' parameter interval on one common line, and the overlap of the two intervals is the cut. Each
    ''' end of the cut lies either on B's boundary or inside B, and that choice selects the split
    ''' routine.
    ''' </summary>
    Private Function splitTriangleByTriangle(ByVal triangleA As TrianglePointIndexSet, ByVal triangleB As TrianglePointIndexSet) As TrianglePointIndexSet()
        Dim planeA As Plane3
        Dim planeB As Plane3
        Dim relationA As TrianglePlaneIntersection
        Dim relationB As TrianglePlaneIntersection
        Dim intersectionLine As Line
        Dim startA, endA, startB, endB As Double
        Dim swappedA, swappedB As Boolean
        Dim pointAtStartA, pointAtEndA, pointAtStartB, pointAtEndB As Integer
        Dim edgeAtStartA, edgeAtEndA, edgeAtStartB, edgeAtEndB As EdgeIndexSet

        ' A is classified first against B's plane, so coplanar or separated pairs leave before
        ' planeA is computed.
        planeB = getTrianglePlane(triangleB)
        relationA = classifyTriangleAgainstPlane(triangleA, planeB)
        intersectionLine = Nothing

        Select Case relationA.kind
            Case TrianglePlaneRelation.NoIntersection
                Return Nothing
            Case TrianglePlaneRelation.Coplanar
                Return Nothing
        End Select

        planeA = getTrianglePlane(triangleA)
        relationB = classifyTriangleAgainstPlane(triangleB, planeA)
        ' B may still be Coplanar at this point; that case falls through to the throw at the end.
        If relationB.kind = TrianglePlaneRelation.NoIntersection Then
            Return Nothing
        End If

        ' interval of the first triangle on the intersection line
        Select Case relationA.kind
            Case TrianglePlaneRelation.Crossing
                intersectionLine = New Line(planeA, planeB)
                ' For Crossing, the two planes meet in a line, and A's interval on it runs between
                ' the points where its two crossing edges, index1-index3 and index2-index3, reach
                ' that line, taken as the first components from Line.getSkewComponents.
                startA = Line.getSkewComponents(intersectionLine, New Line(newPoints(relationA.index1), newPoints(relationA.index3))).Item1
                endA = Line.getSkewComponents(intersectionLine, New Line(newPoints(relationA.index2), newPoints(relationA.index3))).Item1
            ' For EdgeOnPlane, A's edge lying in B's plane becomes the line itself, and A's
            ' interval runs from 0 to the edge length.
            Case TrianglePlaneRelation.EdgeOnPlane
                Dim edgeSegment As New LineSegment(newPoints(relationA.index1), newPoints(relationA.index2))
                startA = 0
                endA = edgeSegment.Length
                intersectionLine = edgeSegment
            ' For VertexOnPlane, the line runs from A's on-plane vertex to the point where the
            ' opposite edge meets B's plane, and A's interval runs from 0 to that segment's
            ' length.
            Case TrianglePlaneRelation.VertexOnPlane
                Dim oppositeEdge As New Line(newPoints(relationA.index1), newPoints(relationA.index2))
                Dim edgePoint As Point3 = Intersections.LineIntersectionPoint(planeB, oppositeEdge)
                Dim vertexSegment As New LineSegment(newPoints(relationA.index3), edgePoint)
                startA = 0
                endA = vertexSegment.Length
                intersectionLine = vertexSegment
        End Select

        ' interval of the second triangle on the intersection line
        Select Case relationB.kind
            Case TrianglePlaneRelation.Crossing
                startB = Line.getSkewComponents(intersectionLine, New Line(newPoints(relationB.index1), newPoints(relationB.index3))).Item1
                endB = Line.getSkewComponents(intersectionLine, New Line(newPoints(relationB.index2), newPoints(relationB.index3))).Item1
            Case TrianglePlaneRelation.EdgeOnPlane
                startB = intersectionLine.getProjectionComponentOf(newPoints(relationB.index1))
                endB = intersectionLine.getProjectionComponentOf(newPoints(relationB.index2))
            Case TrianglePlaneRelation.VertexOnPlane
                Dim oppositeEdgeB As New Line(newPoints(relationB.index1), newPoints(relationB.index2))
                startB = intersectionLine.getProjectionComponentOf(newPoints(relationB.index3))
                endB = Line.getSkewComponents(intersectionLine, oppositeEdgeB).Item1
        End Select

        ' The returned flags record whether each interval's ends came reversed; they decide below
        ' which edge or vertex of a triangle belongs to each end.
        swappedA = orderInterval(startA, endA)
        swappedB = orderInterval(startB, endB)
        ' The intervals must overlap by more than Epsilon. For example, A on [0, 1] and B on [1,
        ' 2] touch at one point only: 1 - 1e-8 < 1, so nothing is cut.
        If endA - Epsilon < startB OrElse endB - Epsilon < startA Then
            Return Nothing
        End If

        ' The values -1 and Nothing mean that an end has no existing vertex or edge yet; where a
        ' triangle has a vertex at an interval end, that vertex index is reused instead of adding
        ' a point.
        pointAtStartA = -1
        pointAtEndA = -1
        pointAtStartB = -1
        pointAtEndB = -1
        edgeAtStartA = Nothing
        edgeAtEndA = Nothing
        edgeAtStartB = Nothing
        edgeAtEndB = Nothing

        ' For Crossing without a swap, the start lies on edge index1-index3 and the end on edge
        ' index2-index3, because startA and startB came from those edges; a swap exchanges them.
        Select Case relationA.kind
            Case TrianglePlaneRelation.Crossing
                edgeAtStartA = If(swappedA, New EdgeIndexSet(relationA.index2, relationA.index3), New EdgeIndexSet(relationA.index1, relationA.index3))
                edgeAtEndA = If(swappedA, New EdgeIndexSet(relationA.index1, relationA.index3), New EdgeIndexSet(relationA.index2, relationA.index3))
            Case TrianglePlaneRelation.VertexOnPlane
                If swappedA Then
                    pointAtEndA = relationA.index3
                    edgeAtStartA = New EdgeIndexSet(relationA.index1, relationA.index2)
                Else
                    pointAtStartA = relationA.index3
                    edgeAtEndA = New EdgeIndexSet(relationA.index1, relationA.index2)
                End If
            Case TrianglePlaneRelation.EdgeOnPlane
                pointAtStartA = If(swappedA, relationA.index2, relationA.index1)
                pointAtEndA = If(swappedA, relationA.index1, relationA.index2)
        End Select

        Select Case relationB.kind
            Case TrianglePlaneRelation.Crossing
                edgeAtStartB = If(swappedB, New EdgeIndexSet(relationB.index2, relationB.index3), New EdgeIndexSet(relationB.index1, relationB.index3))
                edgeAtEndB = If(swappedB, New EdgeIndexSet(relationB.index1, relationB.index3), New EdgeIndexSet(relationB.index2, relationB.index3))
            Case TrianglePlaneRelation.VertexOnPlane
                If swappedB Then
                    pointAtEndB = relationB.index3
                    edgeAtStartB = New EdgeIndexSet(relationB.index1, relationB.index2)
                Else
                    pointAtStartB = relationB.index3
                    edgeAtEndB = New EdgeIndexSet(relationB.index1, relationB.index2)
                End If
            Case TrianglePlaneRelation.EdgeOnPlane
                pointAtStartB = If(swappedB, relationB.index2, relationB.index1)
                pointAtEndB = If(swappedB, relationB.index1, relationB.index2)
        End Select

        ' The overlap runs from the later start to the earlier end. An end taken from B's interval
        ' lies on B's boundary, while one taken from A's interval lies inside B. Ends within
        ' Epsilon of each other are treated as one shared point.
        If startA + Epsilon < startB Then
            If endA + Epsilon < endB Then
                ' B starts after A and A ends before B, so the cut runs from B's edge into B's
                ' interior and ends at A's boundary point.
                If pointAtStartB = -1 Then pointAtStartB = getIntersectionPointIndex(edgeAtStartB, startB, relationB, intersectionLine, triangleA)
                If pointAtEndA = -1 Then pointAtEndA = getIntersectionPointIndex(edgeAtEndA, endA, relationA, intersectionLine, triangleB)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleEdgeToInterior(relationB, pointAtStartB, pointAtEndA, swappedB)
                    Case TrianglePlaneRelation.VertexOnPlane
                        If swappedB Then
                            Return splitVertexTriangleInteriorAndEdge(relationB, pointAtEndA, pointAtStartB)
                        End If
                        Return splitVertexTriangleToInterior(relationB, pointAtEndA)
                    Case TrianglePlaneRelation.EdgeOnPlane
                        Return splitEdgeTriangleAtPoint(relationB, pointAtEndA)
                End Select
            ElseIf endB + Epsilon < endA Then
                If relationB.kind = TrianglePlaneRelation.EdgeOnPlane Then
                    Return Nothing
                End If
                If pointAtStartB = -1 Then pointAtStartB = getIntersectionPointIndex(edgeAtStartB, startB, relationB, intersectionLine, triangleA)
                If pointAtEndB = -1 Then pointAtEndB = getIntersectionPointIndex(edgeAtEndB, endB, relationB, intersectionLine, triangleA)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleEdgeToEdge(relationB, pointAtStartB, pointAtEndB, swappedB)
                    Case TrianglePlaneRelation.VertexOnPlane
                        Return splitVertexTriangleToEdge(relationB, If(swappedB, pointAtStartB, pointAtEndB))
                End Select
            Else
                If relationB.kind = TrianglePlaneRelation.EdgeOnPlane Then
                    Return Nothing
                End If
                ' When the ends coincide, an existing vertex of A is used, or else one of B;
                ' otherwise a single point is added where both end edges meet the line, so that A
                ' and B share it.
                Dim endPoint As Integer = pointAtEndA
                If endPoint = -1 Then endPoint = pointAtEndB
                If endPoint = -1 Then endPoint = addIntersectionPoint(edgeAtEndA, edgeAtEndB, intersectionLine, endA)
                If pointAtStartB = -1 Then pointAtStartB = getIntersectionPointIndex(edgeAtStartB, startB, relationB, intersectionLine, triangleA)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleEdgeToEdge(relationB, pointAtStartB, endPoint, swappedB)
                    Case TrianglePlaneRelation.VertexOnPlane
                        Return splitVertexTriangleToEdge(relationB, If(swappedB, pointAtStartB, endPoint))
                End Select
            End If
        ElseIf startB + Epsilon < startA Then
            If endB + Epsilon < endA Then
                If pointAtStartA = -1 Then pointAtStartA = getIntersectionPointIndex(edgeAtStartA, startA, relationA, intersectionLine, triangleB)
                If pointAtEndB = -1 Then pointAtEndB = getIntersectionPointIndex(edgeAtEndB, endB, relationB, intersectionLine, triangleA)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleInteriorToEdge(relationB, pointAtEndB, pointAtStartA, swappedB)
                    Case TrianglePlaneRelation.VertexOnPlane
                        If swappedB Then
                            Return splitVertexTriangleToInterior(relationB, pointAtStartA)
                        End If
                        Return splitVertexTriangleInteriorAndEdge(relationB, pointAtStartA, pointAtEndB)
                    Case TrianglePlaneRelation.EdgeOnPlane
                        Return splitEdgeTriangleAtPoint(relationB, pointAtStartA)
                End Select
            ElseIf endA + Epsilon < endB Then
                If pointAtStartA = -1 Then pointAtStartA = getIntersectionPointIndex(edgeAtStartA, startA, relationA, intersectionLine, triangleB)
                If pointAtEndA = -1 Then pointAtEndA = getIntersectionPointIndex(edgeAtEndA, endA, relationA, intersectionLine, triangleB)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleInteriorToInterior(relationB, pointAtStartA, pointAtEndA, swappedB)
                    Case TrianglePlaneRelation.VertexOnPlane
                        Return splitVertexTriangleAtInteriorPoints(relationB, pointAtStartA, pointAtEndA)
                    Case TrianglePlaneRelation.EdgeOnPlane
                        Return splitEdgeTriangleAtPoints(relationB, pointAtStartA, pointAtEndA, swappedB)
                End Select
            Else
                If pointAtStartA = -1 Then pointAtStartA = getIntersectionPointIndex(edgeAtStartA, startA, relationA, intersectionLine, triangleB)
                Dim endPoint As Integer = pointAtEndA
                If endPoint = -1 Then endPoint = pointAtEndB
                If endPoint = -1 Then endPoint = addIntersectionPoint(edgeAtEndA, edgeAtEndB, intersectionLine, endA)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleInteriorToEdge(relationB, endPoint, pointAtStartA, swappedB)
                    Case TrianglePlaneRelation.VertexOnPlane
                        If swappedB Then
                            Return splitVertexTriangleToInterior(relationB, pointAtStartA)
                        End If
                        Return splitVertexTriangleInteriorAndEdge(relationB, pointAtStartA, endPoint)
                    Case TrianglePlaneRelation.EdgeOnPlane
                        Return splitEdgeTriangleAtPoint(relationB, pointAtStartA)
                End Select
            End If
        Else
            ' The starts coincide and A ends first, so the cut starts on B's boundary and ends
            ' inside B.
            If endA + Epsilon < endB Then
                If pointAtEndA = -1 Then pointAtEndA = getIntersectionPointIndex(edgeAtEndA, endA, relationA, intersectionLine, triangleB)
                ' An unswapped on-plane vertex of B sits at the start, so the cut runs from that
                ' vertex to A's end point and no start point is needed.
                If relationB.kind = TrianglePlaneRelation.VertexOnPlane And Not swappedB Then
                    Return splitVertexTriangleToInterior(relationB, pointAtEndA)
                End If
                Dim startPoint As Integer = pointAtStartA
                If startPoint = -1 Then startPoint = pointAtStartB
                If startPoint = -1 Then startPoint = addIntersectionPoint(edgeAtStartA, edgeAtStartB, intersectionLine, startA)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleEdgeToInterior(relationB, startPoint, pointAtEndA, swappedB)
                    Case TrianglePlaneRelation.EdgeOnPlane
                        Return splitEdgeTriangleAtPoint(relationB, pointAtEndA)
                    Case TrianglePlaneRelation.VertexOnPlane
                        Return splitVertexTriangleInteriorAndEdge(relationB, pointAtEndA, startPoint)
                End Select
            ElseIf endB + Epsilon < endA Then
                If relationB.kind = TrianglePlaneRelation.EdgeOnPlane Then
                    Return Nothing
                End If
                If pointAtEndB = -1 Then pointAtEndB = getIntersectionPointIndex(edgeAtEndB, endB, relationB, intersectionLine, triangleA)
                If relationB.kind = TrianglePlaneRelation.VertexOnPlane And Not swappedB Then
                    Return splitVertexTriangleToEdge(relationB, pointAtEndB)
                End If
                Dim startPoint As Integer = pointAtStartA
                If startPoint = -1 Then startPoint = pointAtStartB
                If startPoint = -1 Then startPoint = addIntersectionPoint(edgeAtStartA, edgeAtStartB, intersectionLine, startA)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleEdgeToEdge(relationB, startPoint, pointAtEndB, swappedB)
                    Case TrianglePlaneRelation.VertexOnPlane
                        Return splitVertexTriangleToEdge(relationB, startPoint)
                End Select
            Else
                If relationB.kind = TrianglePlaneRelation.EdgeOnPlane Then
                    Return Nothing
                End If
                Dim startPoint As Integer = pointAtStartA
                If startPoint = -1 Then startPoint = pointAtStartB
                If startPoint = -1 Then startPoint = addIntersectionPoint(edgeAtStartA, edgeAtStartB, intersectionLine, startA)
                Dim endPoint As Integer = pointAtEndA
                If endPoint = -1 Then endPoint = pointAtEndB
                If endPoint = -1 Then endPoint = addIntersectionPoint(edgeAtEndA, edgeAtEndB, intersectionLine, endA)
                Select Case relationB.kind
                    Case TrianglePlaneRelation.Crossing
                        Return splitTriangleEdgeToEdge(relationB, startPoint, endPoint, swappedB)
                    Case TrianglePlaneRelation.VertexOnPlane
                        Return splitVertexTriangleToEdge(relationB, If(swappedB, startPoint, endPoint))
                End Select
            End If
        End If

        ' Reached only when relationB.kind matches none of the cases that the chosen branch
        ' handles, for example Coplanar; the catch in withoutSelfIntersections handles this
        ' exception type by keeping the whole triangle.
        Throw New IntersectionIntervalNotFoundException("")
    End Function

    ''' <summary>
    ''' Returns the index of the point where an edge meets the intersection line at the given
    ''' parameter. addIntersectionPoint receives the edge together with the other triangle, or, for
    ''' an EdgeOnPlane relation, the edge together with the relation's on-plane edge through the
    ''' other overload.
    ''' </summary>
    Private Function getIntersectionPointIndex(ByVal edge As EdgeIndexSet, ByVal parameter As Double, ByVal relation As TrianglePlaneIntersection, ByVal intersectionLine As Line, ByVal otherTriangle As TrianglePointIndexSet) As Integer
        If relation.kind <> TrianglePlaneRelation.EdgeOnPlane Then
            Return addIntersectionPoint(edge, otherTriangle, intersectionLine, parameter)
        End If
        Return addIntersectionPoint(edge, New EdgeIndexSet(relation.index1, relation.index2), intersectionLine, parameter)
    End Function

    ''' <summary>
    ''' Swaps two integers in place through ByRef.
    ''' </summary>
    Private Sub exch(ByRef a As Integer, ByRef b As Integer)
        Dim temp As Integer

        temp = a
        a = b
        b = temp
    End Sub
End Class
End Namespace
