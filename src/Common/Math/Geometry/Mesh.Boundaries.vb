' Finds the open edges of a triangle mesh, closes them with fan patches, and extracts a
' consistently wound surface from the mesh. getBoundaryEdges and getOpenTriangles take the
' edge-to-triangle map from getEdgeTriangles and walk triangles across edges shared by exactly two
' triangles. getBoundaries chains single-triangle edges into point loops. closeBoundaries fans
' each loop around its bounding-box center through meshBoundaryPath, then merges the patches into
' this mesh's _points and _triangleIndices. getSurface starts at the triangle farthest along a
' closed triangle's normal line and spreads its winding across edges, reversing triangles whose
' shared edge runs the same way.
Imports iRing.Utilities

Namespace Common.Math.Geometry
Partial Public Class Mesh

    ''' <summary>
    ''' Treats both ranges as closed and accepts bounds in either order, so touching endpoints count
    ''' as overlap: [1,3] and [3,5] take the min1 &lt; min2 branch, where max1 = 3 is not below 3,
    ''' and return True.
    ''' </summary>
    Private Function intervalsOverlap(min1 As Double, max1 As Double, min2 As Double, max2 As Double) As Boolean
        If min1 > max1 Then
            Dim swap1 As Double = min1
            min1 = max1
            max1 = swap1
        End If
        If min2 > max2 Then
            Dim swap2 As Double = min2
            min2 = max2
            max2 = swap2
        End If

        ' Once both intervals are ordered, only two gaps are possible: the first ends before the
        ' second starts, or the second ends before the first starts.
        If min1 < min2 Then
            If max1 < min2 Then
                Return False
            End If
            Return True
        End If

        If max2 < min1 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Classifies how two triangles meet by the vertex indices they share. Two shared indices go to
    ''' handleSharedEdge with that edge's slots in each triangle, and one goes to
    ''' handleSharedVertex. Only triangles with no shared index reach the geometric edge test. A
    ''' third shared index is never examined because the method returns at the second.
    ''' </summary>
    Private Sub checkTrianglePair(first As TrianglePointIndexSet, second As TrianglePointIndexSet)
        Dim firstVertices As Integer() = {first.P1, first.P2, first.P3}
        Dim secondVertices As Integer() = {second.P1, second.P2, second.P3}
        ' Maps each vertex index of the first triangle to its slot 0..2; Dictionary.Add throws if
        ' the triangle repeats an index.
        Dim vertexPositions As New Dictionary(Of Integer, Integer)
        For n As Integer = 0 To 2
            vertexPositions.Add(firstVertices(n), n)
        Next

        Dim sharedFirst As Integer = -1
        Dim sharedSecond As Integer = -1
        For p As Integer = 0 To 2
            If vertexPositions.ContainsKey(secondVertices(p)) Then
                ' sharedFirst and sharedSecond keep the slots of the first match in each triangle;
                ' -1 means no match yet.
                If sharedFirst = -1 Then
                    sharedFirst = vertexPositions(secondVertices(p))
                    sharedSecond = p
                Else
                    handleSharedEdge(first, sharedFirst, vertexPositions(secondVertices(p)), second, sharedSecond, p)
                    Return
                End If
            End If
        Next

        If sharedFirst <> -1 Then
            handleSharedVertex(first, sharedFirst, second, sharedSecond)
            Return
        End If

        ' Builds each triangle's three edges as segments from vertex u to vertex u+1, wrapping at
        ' 3, so segment 2 joins P3 back to P1.
        Dim firstPoints As Point3() = {_points(first.P1), _points(first.P2), _points(first.P3)}
        Dim secondPoints As Point3() = {_points(second.P1), _points(second.P2), _points(second.P3)}
        Dim firstSegments(2) As LineSegment
        Dim secondSegments(2) As LineSegment
        For u As Integer = 0 To 2
            firstSegments(u) = New LineSegment(firstPoints(u), firstPoints((u + 1) Mod 3))
            secondSegments(u) = New LineSegment(secondPoints(u), secondPoints((u + 1) Mod 3))
        Next

        For v As Integer = 0 To 2
            For w As Integer = 0 To 2
                Dim firstSegment As LineSegment = firstSegments(v)
                Dim secondSegment As LineSegment = secondSegments(w)
                ' Every pair of the 3 x 3 segments is tried; pairs for which getSkewComponents
                ' returns Nothing are skipped.
                Dim skewComponents As Tuple(Of Double, Double) = Line.getSkewComponents(firstSegment, secondSegment)
                If skewComponents Is Nothing Then Continue For
                Dim firstComponent As Double = skewComponents.Item1
                Dim secondComponent As Double = skewComponents.Item2
                ' The components are compared against segment lengths, so they are read as
                ' distances along each segment. A pair counts only when both lie strictly inside
                ' their segments, more than Epsilon from either end, so contacts at or near
                ' vertices do not stop the scan.
                If Epsilon < firstComponent AndAlso firstComponent < firstSegment.Length - Epsilon Then
                    If Epsilon < secondComponent AndAlso secondComponent < secondSegment.Length - Epsilon Then Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the line parameter where ray meets the triangle's plane if that point lies inside
    ''' the triangle, edges included, and Double.NaN otherwise; getSurface relies on NaN failing
    ''' every &gt; comparison.
    ''' </summary>
    Private Function getRayIntersection(ray As Line, triangle As TrianglePointIndexSet) As Double
        Dim origin As Point3 = _points(triangle.P1)
        Dim side1 As Vector3 = _points(triangle.P2) - origin
        Dim side2 As Vector3 = _points(triangle.P3) - origin
        Dim normal As Vector3 = side1.crossProduct(side2)
        ' The plane passes through P1 with the unnormalized cross-product normal, so its
        ' orientation follows the triangle's winding.
        Dim plane As New Plane3(origin, normal)
        Dim lineParameter As Double = Intersections.LineIntersectionComponent(plane, ray)
        Dim intersectionPoint As Point3 = ray.getPointAt(lineParameter)
        Dim planeDistance As Double = intersectionPoint.distanceTo(plane.project(intersectionPoint))
        Dim offset As Vector3 = intersectionPoint - origin

        'coordenadas baricentricas del punto de interseccion
        Dim denominator As Double = side1.dotProduct(side2) ^ 2 - side1.dotProduct(side1) * side2.dotProduct(side2)
        ' Solves offset = s1*side1 + s2*side2 by Cramer's rule on the dot-product system; the
        ' denominator is the negated Gram determinant and is zero for a degenerate triangle.
        ' Example: offset = 0.25*side1 + 0.25*side2 gives s1 = s2 = 0.25.
        Dim s1 As Double = (side1.dotProduct(side2) * offset.dotProduct(side2) - side2.dotProduct(side2) * offset.dotProduct(side1)) / denominator
        Dim s2 As Double = (side1.dotProduct(side2) * offset.dotProduct(side1) - side1.dotProduct(side1) * offset.dotProduct(side2)) / denominator
        ' Inside test: both weights non-negative and their sum at most 1. With s1 = s2 = 0.25 the
        ' sum 0.5 passes, while s1 = 0.7 and s2 = 0.6 sum to 1.3 and give NaN.
        If s1 >= 0 AndAlso s2 >= 0 AndAlso s1 + s2 <= 1 Then
            Return lineParameter
        End If
        Return Double.NaN
    End Function

    ''' <summary>
    ''' Marks every triangle of a component open when any triangle in it has an edge owned by only
    ''' one triangle. Components grow breadth-first only across edges with exactly two triangles, so
    ''' edges with three or more triangles split components. meshEdgeTriangles must hold every edge
    ''' of every triangle, because the Dictionary indexer throws on a missing key.
    ''' </summary>
    Private Function getOpenTriangles(meshEdgeTriangles As Dictionary(Of Edge, List(Of Integer))) As Boolean()
        Dim triangleIsOpen(_triangleIndices.Count - 1) As Boolean
        Dim triangleWasUsed(_triangleIndices.Count - 1) As Boolean

        For i As Integer = 0 To _triangleIndices.Count - 1
            If triangleWasUsed(i) Then Continue For
            Dim touchesBoundary As Boolean = False
            Dim component As New List(Of Integer)
            Dim triangleQueue As New Queue(Of Integer)
            triangleQueue.Enqueue(i)

            While triangleQueue.Count > 0
                Dim currentIndex As Integer = triangleQueue.Dequeue()
                ' A triangle can be queued more than once through different edges; checking the
                ' flag on dequeue processes each one once.
                If triangleWasUsed(currentIndex) Then Continue While
                triangleWasUsed(currentIndex) = True
                component.Add(currentIndex)
                Dim triangle As TrianglePointIndexSet = _triangleIndices(currentIndex)
                Dim triangleVertices As Integer() = {triangle.P1, triangle.P2, triangle.P3}
                For j As Integer = 0 To 2
                    Dim meshEdge As New Edge(triangleVertices(j), triangleVertices((j + 1) Mod 3))
                    Dim linkedCount As Integer = meshEdgeTriangles(meshEdge).Count
                    If linkedCount = 1 Then
                        touchesBoundary = True
                    ElseIf linkedCount = 2 Then
                        ' With two owners, the neighbour is whichever entry is not the current
                        ' triangle.
                        If meshEdgeTriangles(meshEdge)(0) = currentIndex Then
                            triangleQueue.Enqueue(meshEdgeTriangles(meshEdge)(1))
                        Else
                            triangleQueue.Enqueue(meshEdgeTriangles(meshEdge)(0))
                        End If
                    End If
                Next
            End While

            If touchesBoundary Then
                For Each componentIndex As Integer In component
                    triangleIsOpen(componentIndex) = True
                Next
            End If
        Next

        Return triangleIsOpen
    End Function

    ''' <summary>
    ''' Collects every edge owned by exactly one triangle, in that triangle's vertex order. The walk
    ''' visits each triangle once, so each boundary edge is listed once, which the per-edge flags in
    ''' getBoundaries depend on.
    ''' </summary>
    Private Function getBoundaryEdges() As List(Of Edge)
        Dim meshEdgeTriangles As Dictionary(Of Edge, List(Of Integer)) = getEdgeTriangles()
        Dim boundaries As New List(Of Edge)
        Dim triangleWasUsed(_triangleIndices.Count - 1) As Boolean

        For i As Integer = 0 To _triangleIndices.Count - 1
            If triangleWasUsed(i) Then Continue For
            Dim component As New List(Of Integer)
            Dim triangleQueue As New Queue(Of Integer)
            triangleQueue.Enqueue(i)

            While triangleQueue.Count > 0
                Dim currentIndex As Integer = triangleQueue.Dequeue()
                If triangleWasUsed(currentIndex) Then Continue While
                triangleWasUsed(currentIndex) = True
                component.Add(currentIndex)
                Dim triangle As TrianglePointIndexSet = _triangleIndices(currentIndex)
                Dim triangleVertices As Integer() = {triangle.P1, triangle.P2, triangle.P3}
                For j As Integer = 0 To 2
                    Dim meshEdge As New Edge(triangleVertices(j), triangleVertices((j + 1) Mod 3))
                    Dim linkedCount As Integer = meshEdgeTriangles(meshEdge).Count
                    If linkedCount = 1 Then
                        boundaries.Add(meshEdge)
                    ElseIf linkedCount = 2 Then
                        If meshEdgeTriangles(meshEdge)(0) = currentIndex Then
                            triangleQueue.Enqueue(meshEdgeTriangles(meshEdge)(1))
                        Else
                            triangleQueue.Enqueue(meshEdgeTriangles(meshEdge)(0))
                        End If
                    End If
                Next
            End While
        Next

        Return boundaries
    End Function

    ''' <summary>
    ''' Builds a line that starts inside the triangle and points along its winding normal. The start
    ''' is the midpoint of P1 and the midpoint of P2-P3, with weights 1/2, 1/4 and 1/4: for (0,0,0),
    ''' (4,0,0), (0,4,0) it is (1,1,0).
    ''' </summary>
    Private Function getTriangleNormalLine(triangle As TrianglePointIndexSet) As Line
        Dim firstPoint As Point3 = _points(triangle.P1)
        Dim secondPoint As Point3 = _points(triangle.P2)
        Dim thirdPoint As Point3 = _points(triangle.P3)
        Dim center As Point3 = Point3.midpoint(firstPoint, Point3.midpoint(secondPoint, thirdPoint))
        Return New Line(center, getTriangleNormal(triangle))
    End Function

    ''' <summary>
    ''' Returns an unnormalized normal whose length is twice the triangle area; swapping any two
    ''' vertices negates it, which is how getSurface reverses a triangle.
    ''' </summary>
    Private Function getTriangleNormal(triangle As TrianglePointIndexSet) As Vector3
        Dim firstPoint As Point3 = _points(triangle.P1)
        Dim secondPoint As Point3 = _points(triangle.P2)
        Dim thirdPoint As Point3 = _points(triangle.P3)
        Return (secondPoint - firstPoint).crossProduct(thirdPoint - firstPoint)
    End Function

    ''' <summary>
    ''' Returns the vertex index that is not on the given edge; when P1 and P2 are both on it, P3 is
    ''' returned without a check.
    ''' </summary>
    Private Function getOppositeVertex(triangle As TrianglePointIndexSet, edgeStart As Integer, edgeEnd As Integer) As Integer
        If triangle.P1 <> edgeStart AndAlso triangle.P1 <> edgeEnd Then
            Return triangle.P1
        ElseIf triangle.P2 <> edgeStart AndAlso triangle.P2 <> edgeEnd Then
            Return triangle.P2
        Else
            Return triangle.P3
        End If
    End Function

    ''' <summary>
    ''' Replaces this mesh with itself plus one fan patch per boundary loop; loops of fewer than
    ''' three points get no patch and stay open. The merged points and triangles are taken as new
    ''' arrays through ToArray.
    ''' </summary>
    Public Overridable Sub closeBoundaries()
        Dim loops As List(Of List(Of Point3)) = getBoundaries()
        Dim bounadriesClosed As Boolean = (loops.Count = 0)

        ' A mesh with no boundary edges is left unchanged.
        If bounadriesClosed Then Exit Sub

        Dim loopCurveMeshes As New List(Of Mesh)
        For Each boundaryLoop As List(Of Point3) In loops
            Dim loopCurveMesh As Mesh = meshBoundaryPath(boundaryLoop)
            If loopCurveMesh IsNot Nothing Then loopCurveMeshes.Add(loopCurveMesh)
        Next boundaryLoop

        loopCurveMeshes.Add(Me)

        Dim combined As Mesh = Mesh.CombineMeshes(loopCurveMeshes)
        _points = combined._points.ToArray
        _triangleIndices = combined._triangleIndices.ToArray
    End Sub

    ''' <summary>
    ''' Triangulates a loop as a fan around the center of the points' bounding box. The center is
    ''' appended to the caller's list, so that list grows by one point. The triangles follow the
    ''' loop order, and the last one closes back to point 0. Example: 4 loop points give center
    ''' index 4 and triangles (0,1,4), (1,2,4), (2,3,4), (3,0,4). Returns Nothing for a null list or
    ''' fewer than three points.
    ''' </summary>
    Public Shared Function meshBoundaryPath(points As List(Of Point3)) As Mesh
        If points Is Nothing OrElse points.Count < 3 Then Return Nothing

        Dim triangles As New List(Of TrianglePointIndexSet)

        'centerpoint
        Dim bb = points.boundingBox
        ' Takes the midpoint on each axis; this formula gives the same result whichever of Item1
        ' and Item2 is larger.
        Dim cX = bb.Item1.x + (bb.Item2.x - bb.Item1.x) / 2
        Dim cY = bb.Item1.y + (bb.Item2.y - bb.Item1.y) / 2
        Dim cZ = bb.Item1.z + (bb.Item2.z - bb.Item1.z) / 2
        Dim center As New Point3(cX, cY, cZ)

        points.Add(center)

        Dim centerIndex As Integer = points.Count - 1

        For i As Integer = 0 To centerIndex - 1
            If i = centerIndex - 1 Then
                Dim newTriangle As New TrianglePointIndexSet(i, 0, centerIndex)
                triangles.Add(newTriangle)
            Else
                Dim newTriangle As New TrianglePointIndexSet(i, i + 1, centerIndex)
                triangles.Add(newTriangle)
            End If
        Next

        Dim bounadryMesh As New Mesh(points, triangles)
        Return bounadryMesh
    End Function

    ''' <summary>
    ''' Chains boundary edges into point loops. Each step scans for an unprocessed edge that shares
    ''' the current end vertex, in either direction, and moves to that edge's other end. Where
    ''' several edges match, the first one in list order wins.
    ''' </summary>
    Public Function getBoundaries() As List(Of List(Of Point3))
        Dim boundaries As List(Of Edge) = Me.getBoundaryEdges()
        Dim loops As New List(Of List(Of Point3))
        ' Holds one flag per boundary edge for edges already placed in a loop; with no boundary
        ' edges, both this array and the result are empty.
        Dim verticesProcessedor As Boolean() = New Boolean(0 To boundaries.Count - 1) {}

        For i As Integer = 0 To boundaries.Count - 1
            If verticesProcessedor(i) Then Continue For
            verticesProcessedor(i) = True
            Dim boundary As Edge = boundaries(i)
            Dim boundaryIndex As Integer = boundary.EndIndex()
            Dim boundaryLoop As New List(Of Point3)
            boundaryLoop.Add(_points(boundary.StartIndex()))
            boundaryLoop.Add(_points(boundary.EndIndex()))
            For n As Integer = 0 To boundaries.Count - 1
                If verticesProcessedor(n) Then Continue For
                If boundaryIndex = boundaries(n).StartIndex() Then
                    boundaryLoop.Add(_points(boundaries(n).EndIndex()))
                    verticesProcessedor(n) = True
                    boundaryIndex = boundaries(n).EndIndex()
                    ' Restarts the scan after each step. Continue For then advances n to 1, which
                    ' skips nothing because edge 0 is always marked by the first outer iteration.
                    n = 0
                    Continue For
                ElseIf boundaryIndex = boundaries(n).EndIndex() Then
                    boundaryLoop.Add(_points(boundaries(n).StartIndex()))
                    verticesProcessedor(n) = True
                    boundaryIndex = boundaries(n).StartIndex()
                    n = 0
                    Continue For
                End If
            Next
            ' In a loop that closes, the last edge leads back to the start vertex, so its point
            ' repeats the first. Example: edges (0,1), (1,2), (2,0) give p0, p1, p2, p0, which is
            ' trimmed to p0, p1, p2.
            boundaryLoop.RemoveAt(boundaryLoop.Count - 1) 'remove double boundaryLoop.First point placed at end.
            loops.Add(boundaryLoop)
        Next
        Return loops
    End Function

    ''' <summary>
    ''' Builds a new mesh from the closed triangles reachable from an outermost seed and rewinds
    ''' them to face one way. The seed is the farthest triangle hit along the normal line of the
    ''' first closed triangle. Its winding is aligned with that line and then spread across edges.
    ''' Returns Nothing when every triangle is open or no closed triangle is hit.
    ''' </summary>
    Public Function getSurface() As Mesh
        Dim meshEdgeTriangles As Dictionary(Of Edge, List(Of Integer)) = getEdgeTriangles()
        Dim triangleIsOpen As Boolean() = getOpenTriangles(meshEdgeTriangles)
        Dim outsideLine As Line = Nothing

        'linea normal al primer triangulo de una parte cerrada
        For i As Integer = 0 To _triangleIndices.Count - 1
            If Not triangleIsOpen(i) Then
                outsideLine = getTriangleNormalLine(_triangleIndices(i))
                Exit For
            End If
        Next

        If outsideLine Is Nothing Then Return Nothing

        'triangulo mas lejano que cruza la linea
        Dim currentExtreme As Double = Double.NegativeInfinity
        Dim extremeTriangleIndex As Integer = -1
        For a As Integer = 0 To _triangleIndices.Count - 1
            If triangleIsOpen(a) Then Continue For
            ' Misses return NaN, and NaN > currentExtreme is always False, so a miss never becomes
            ' the extreme; the largest parameter is the last surface crossed along the normal
            ' direction.
            Dim distance As Double = getRayIntersection(outsideLine, _triangleIndices(a))
            If distance > currentExtreme Then
                currentExtreme = distance
                extremeTriangleIndex = a
            End If
        Next

        If currentExtreme = Double.NegativeInfinity Then Return Nothing

        Dim triangleIsFlipped(_triangleIndices.Count - 1) As Boolean
        Dim extremePlaneNormal As Vector3 = getTriangleNormal(_triangleIndices(extremeTriangleIndex))
        ' A negative dot product means the seed's winding normal points back against the ray, so
        ' the seed is marked for reversal to face along the ray.
        If extremePlaneNormal.dotProduct(outsideLine.Direction) < 0 Then
            triangleIsFlipped(extremeTriangleIndex) = True
        End If

        Dim triangleIndices As New List(Of Integer)
        Dim triangleWasUsed(_triangleIndices.Count - 1) As Boolean
        ' Serves as a deque: neighbours across two-triangle edges go to the front and picks at
        ' edges with more triangles go to the back, so each manifold sheet is finished before the
        ' walk crosses a branching edge.
        Dim triangleQueue As New LinkedList(Of Integer)
        triangleQueue.AddFirst(extremeTriangleIndex)

        'propaga la orientacion por las aristas
        While triangleQueue.Count > 0
            Dim currentIndex As Integer = triangleQueue(0)
            triangleQueue.RemoveFirst()

            If triangleWasUsed(currentIndex) Then Continue While
            triangleWasUsed(currentIndex) = True
            Dim triangle As TrianglePointIndexSet = _triangleIndices(currentIndex)
            triangleIndices.Add(currentIndex)

            Dim triangleVertices As Integer() = {triangle.P1, triangle.P2, triangle.P3}
            For j As Integer = 0 To 2
                Dim edgeStart As Integer = triangleVertices(j)
                Dim edgeEnd As Integer = triangleVertices((j + 1) Mod 3)
                Dim edgeIsAscending As Boolean = edgeStart < edgeEnd
                Dim availableBoundary As New Edge(edgeStart, edgeEnd)
                Dim linkedTriangleIndices As List(Of Integer) = meshEdgeTriangles(availableBoundary)
                Dim triangleToAdd As Integer = -1
                Dim bestAngle As Double = Double.NegativeInfinity

                For Each linkedIndex As Integer In linkedTriangleIndices
                    If linkedIndex = currentIndex Then Continue For

                    Dim isConsistent As Boolean = False
                    Dim linkedTriangle As TrianglePointIndexSet = _triangleIndices(linkedIndex)
                    Dim linkedVertices As Integer() = {linkedTriangle.P1, linkedTriangle.P2, linkedTriangle.P3}
                    For n As Integer = 0 To 2
                        Dim linkedStart As Integer = linkedVertices(n)
                        Dim linkedEnd As Integer = linkedVertices((n + 1) Mod 3)
                        If New Edge(linkedStart, linkedEnd).Equals(availableBoundary) Then
                            Dim linkedIsAscending As Boolean = linkedStart < linkedEnd
                            ' Two triangles wound the same way traverse their shared edge in
                            ' opposite directions, so the ascending flags differ exactly when the
                            ' pair is consistent.
                            isConsistent = edgeIsAscending Xor linkedIsAscending
                            Exit For
                        End If
                    Next

                    ' If any triangle on this edge is already placed, the edge adds nothing.
                    If triangleWasUsed(linkedIndex) Then
                        triangleToAdd = -1
                        Exit For
                    End If

                    ' Not binds before Xor, so the neighbour copies the current flip state,
                    ' inverted when the windings disagree. Example: a current triangle that is not
                    ' flipped with an inconsistent neighbour gives True.
                    triangleIsFlipped(linkedIndex) = triangleIsFlipped(currentIndex) Xor Not isConsistent

                    If linkedTriangleIndices.Count = 2 Then
                        triangleToAdd = linkedIndex
                        Exit For
                    End If

                    'arista con mas de dos triangulos: se elige el de menor angulo hacia afuera
                    Dim currentOpposite As Point3 = _points(getOppositeVertex(triangle, edgeStart, edgeEnd))
                    Dim linkedOpposite As Point3 = _points(getOppositeVertex(linkedTriangle, edgeStart, edgeEnd))
                    Dim currentNormal As Vector3 = getTriangleNormal(triangle)
                    ' Negates the current normal for a flipped triangle, so the plane through its
                    ' opposite vertex faces the way the rewound triangle will.
                    If triangleIsFlipped(currentIndex) Then
                        currentNormal = -1.0 * currentNormal
                    End If
                    Dim currentPlane As New Plane3(currentOpposite, currentNormal)
                    Dim edgePoint As Point3 = _points(availableBoundary.StartIndex())
                    Dim edgeDirection As Vector3 = (edgePoint - _points(availableBoundary.EndIndex())).norm()
                    Dim currentSide As Vector3 = currentOpposite - edgePoint
                    Dim linkedSide As Vector3 = linkedOpposite - edgePoint
                    ' Projects both opposite vertices perpendicular to the edge and normalizes
                    ' them, so their dot product is the cosine of the opening between the two
                    ' triangles. It is 1 when the candidate folds onto the current triangle and -1
                    ' when it continues flat.
                    currentSide = (currentSide - currentSide.dotProduct(edgeDirection) * edgeDirection).norm()
                    linkedSide = (linkedSide - linkedSide.dotProduct(edgeDirection) * edgeDirection).norm()
                    Dim angle As Double = currentSide.dotProduct(linkedSide)
                    ' Candidates that fail Plane3.testPoint move into [-3, -1], below every
                    ' passing candidate's [-1, 1]. Example: a passing cosine of 0.5 stays 0.5 and
                    ' a failing 0.9 becomes -2.9, so the passing one wins.
                    If Not Plane3.testPoint(linkedOpposite, currentPlane) Then angle = -2 - angle
                    If angle > bestAngle Then
                        bestAngle = angle
                        triangleToAdd = linkedIndex
                    End If
                Next

                ' Skips edges that found no candidate, or whose pick was already placed through
                ' another path.
                If triangleToAdd = -1 OrElse triangleWasUsed(triangleToAdd) Then Continue For

                If linkedTriangleIndices.Count = 2 Then
                    triangleQueue.AddFirst(triangleToAdd)
                Else
                    triangleQueue.AddLast(triangleToAdd)
                End If
            Next
        End While

        ' Keeps only triangles the walk reached, so open components and unreached branches are
        ' dropped; flipped ones are rewritten as P2, P1, P3, which reverses their winding.
        Dim newTriangles As New List(Of TrianglePointIndexSet)
        For Each index As Integer In triangleIndices
            Dim triangleSet As TrianglePointIndexSet = _triangleIndices(index)
            If triangleIsFlipped(index) Then
                newTriangles.Add(New TrianglePointIndexSet(triangleSet.P2, triangleSet.P1, triangleSet.P3))
            Else
                newTriangles.Add(triangleSet)
            End If
        Next

        ' The new mesh receives this mesh's point array, so the vertex indices stay valid; points
        ' that are no longer used are not removed.
        Dim newMesh As New Mesh(_points, newTriangles)
        Return newMesh
    End Function
End Class
End Namespace
