' Splits mesh triangles where they cross one another, and records the crossing segments between
' pairs of triangles. The two addIntersectionPoint overloads append each new crossing point to
' newPoints and cache its index, so a crossing reached from several triangles yields one point.
' The split functions take a classified triangle plus point indices and return replacement
' triangles. When a piece of an original edge is replaced, they record child-to-parent links in
' ptIndexPairsToPairsToSplit. GetParentOfBroken follows those links back up, so cache keys stay
' stable after edges are split. AddTrianglesCut works separately: it measures how far two
' triangles overlap along their common line and appends that segment to intersectionPaths.
Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Math.Geometry.Utility
Imports iRing.Utilities.Math

Namespace Common.Math.Geometry
Partial Public Class Mesh


    ''' <summary>
    ''' Returns the index of the point where two edges cross, creating the point on first request.
    ''' The result depends only on the two edges' oldest ancestors, so asking again for any split
    ''' pieces of those edges returns the cached index.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function addIntersectionPoint(ByVal pointIndexSet1 As EdgeIndexSet, ByVal pointIndexSet2 As EdgeIndexSet _
    , ByVal edge As Line, ByVal tolerance As Double) As Int32
        ' If either edge has an entry in keyPtIndexesToPtIndexSets, the call is redirected with
        ' the mapped value standing in for that edge and the other edge passed first. The overload
        ' that handles it is chosen by the type of the mapped value.
        If keyPtIndexesToPtIndexSets.ContainsKey(pointIndexSet1) Then
            Return addIntersectionPoint(pointIndexSet2, keyPtIndexesToPtIndexSets(pointIndexSet1), edge, tolerance)
        ElseIf keyPtIndexesToPtIndexSets.ContainsKey(pointIndexSet2) Then
            Return addIntersectionPoint(pointIndexSet1, keyPtIndexesToPtIndexSets(pointIndexSet2), edge, tolerance)
        Else
            ' This is reached only when neither edge is in keyPtIndexesToPtIndexSets. Both edges are then
            ' mapped to their oldest ancestor, so every child piece of the same original edge
            ' yields the same cached key.
            pointIndexSet1 = GetParentOfBroken(pointIndexSet1)
        End If

        ' Both edges are normalized before the key is built. Otherwise a child piece and its
        ' parent edge would produce two different cache entries for the same crossing.
        pointIndexSet2 = GetParentOfBroken(pointIndexSet2)

        ' current intersection dictionary index
        Dim key As New SubsequentIndeces(pointIndexSet1, pointIndexSet2)

        ' The cache lookup comes before any geometry is computed, so a repeated request adds
        ' nothing to newPoints and leaves startPtInx unchanged.
        If newIntersectPtIndexAndAngularNightbor.ContainsKey(key) Then
            Return newIntersectPtIndexAndAngularNightbor(key)
        End If

        ' Ordering the pair by hash code means the crossing is always measured along the same
        ' edge, whichever order the caller passed them in. When the two hash codes are equal, no
        ' swap happens.
        Dim cutting As Boolean = (pointIndexSet1.GetHashCode() < pointIndexSet2.GetHashCode())
        If cutting Then
            Dim swap As EdgeIndexSet = pointIndexSet1
            pointIndexSet1 = pointIndexSet2
            pointIndexSet2 = swap
        End If

        ' The segments are rebuilt from the current newPoints entries at each edge's I0 and I1
        ' indices, so those indices must already be valid in newPoints.
        Dim l1 As New LineSegment(newPoints(pointIndexSet1.I0), newPoints(pointIndexSet1.I1))
        Dim l2 As New LineSegment(newPoints(pointIndexSet2.I0), newPoints(pointIndexSet2.I1))

        ' calculate the intersection point and add it
        Dim ipoint As Point3 = l1.getPointAt(Line.getSkewComponents(l1, l2).Item1)
        newPoints.Add(ipoint)

        ' add this one to the dictionary of already added intersections
        newIntersectPtIndexAndAngularNightbor.Add(key, startPtInx)
        ' The returned value is the running count taken before the increment. This counter is
        ' shared with addIntersectionPoint and counts only points added by these two methods,
        ' independent of the length of newPoints.
        Dim index As Int32 = startPtInx
        startPtInx += 1
        Return index
    End Function

    ''' <summary>
    ''' Finds proper predecessor in hierrarchy
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function GetParentOfBroken(ByVal key As EdgeIndexSet) As EdgeIndexSet
        Dim parent As EdgeIndexSet
        While ptIndexPairsToPairsToSplit.ContainsKey(key)
            parent = ptIndexPairsToPairsToSplit(key)
            If parent.Equals(key) Then
                Exit While
            End If
            key = parent
        End While
        Return key
    End Function

    ''' <summary>
    ''' Returns the index of the point where an edge crosses a triangle's plane, creating the point
    ''' on first request. Both the triangle and the edge are first reduced to their current
    ''' representatives, so the same crossing reached through split pieces shares one cached index.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function addIntersectionPoint(ByVal pointIndexSet As EdgeIndexSet, ByVal triangleIndexes As TrianglePointIndexSet _
        , ByVal edge As Line, ByVal tolerance As Double) As Int32

        ' Follows ptIndexSetsToSplitPtIndexSets repeatedly until the triangle has no further
        ' mapping, and uses that last triangle to build both the cache key and the plane.
        While ptIndexSetsToSplitPtIndexSets.ContainsKey(triangleIndexes)
            triangleIndexes = ptIndexSetsToSplitPtIndexSets(triangleIndexes)
        End While
        pointIndexSet = GetParentOfBroken(pointIndexSet)
        ' The cache key pairs the edge with the triangle, so the same edge crossing two different
        ' triangles gets two separate points.
        Dim triangleIndexesWithEdgeInfo As Tuple(Of EdgeIndexSet, TrianglePointIndexSet) = New Tuple(Of EdgeIndexSet, TrianglePointIndexSet)(pointIndexSet, triangleIndexes)

        If newIntersectPtIndexesToNewPtIndexSets.ContainsKey(triangleIndexesWithEdgeInfo) Then
            Return newIntersectPtIndexesToNewPtIndexSets(triangleIndexesWithEdgeInfo)
        End If
        Dim l1 As LineSegment = New LineSegment(newPoints(pointIndexSet.I0), newPoints(pointIndexSet.I1))
        Dim pl2 As Plane3 = getTrianglePlane(triangleIndexes)
        ' The edge is clipped as a segment, but the crossing is computed with the triangle's whole
        ' plane, so the result is not tested against the triangle's own bounds here.
        Dim ipoint As Point3 = Intersections.LineIntersectionPoint(pl2, l1)
        newPoints.Add(ipoint)
        newIntersectPtIndexesToNewPtIndexSets.Add(triangleIndexesWithEdgeInfo, startPtInx)
        Dim index As Int32 = startPtInx
        startPtInx += 1
        Return index

    End Function

    ''' <summary>
    ''' Puts start and end in ascending order and reports whether they had to be swapped. For
    ''' example, start 3 and end 1 become 1 and 3 and the result is True. Equal values are left as
    ''' they are, with the result False.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function orderInterval(ByRef start As Double, ByRef [end] As Double) As Boolean
        Dim temp As Double
        Dim turn As Boolean = [end] < start
        If Not turn Then
            Return False
        End If
        temp = start
        start = [end]
        [end] = temp
        Return True
    End Function

    ''' <summary>
    ''' Links each piece of a split edge back to the edge it came from, but only when that edge is
    ''' itself already tracked in ptIndexPairsToPairsToSplit. Untracked edges therefore leave no
    ''' links behind. A piece that already has a parent keeps it, because the first link recorded is
    ''' never overwritten.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub SetTriangleLinkInformation(ByVal from As EdgeIndexSet, ByVal [to] As EdgeIndexSet())
        Dim exists As Boolean = ptIndexPairsToPairsToSplit.ContainsKey(from)
        If Not exists Then
            Return
        End If
        For Each member As EdgeIndexSet In [to]
            If Not ptIndexPairsToPairsToSplit.ContainsKey(member) Then
                ptIndexPairsToPairsToSplit.Add(member, from)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Splits a triangle with one point inside it and one point on an edge into four triangles that
    ''' fan around innerPoint. When swapped is True, edgePoint lies on Vertex1–Vertex3; when it is
    ''' False, edgePoint lies on Vertex2–Vertex3. Only the edge holding edgePoint is split, so only
    ''' that edge gets link information.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitTriangleInteriorToEdge(ByVal triangle As TrianglePlaneIntersection, ByVal edgePoint As Int32 _
        , ByVal innerPoint As Int32, ByVal swapped As Boolean) As TrianglePointIndexSet()
        If swapped Then
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, innerPoint)
            Dim second As New TrianglePointIndexSet(triangle.Vertex1, innerPoint, edgePoint)
            Dim third As New TrianglePointIndexSet(edgePoint, innerPoint, triangle.Vertex3)
            Dim fourth As New TrianglePointIndexSet(innerPoint, triangle.Vertex2, triangle.Vertex3)
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex1, triangle.Vertex3), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex1, edgePoint), New EdgeIndexSet(edgePoint, triangle.Vertex3)})
            Return New TrianglePointIndexSet() {first, second, third, fourth}
        Else
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, innerPoint)
            Dim second As New TrianglePointIndexSet(innerPoint, triangle.Vertex2, edgePoint)
            Dim third As New TrianglePointIndexSet(innerPoint, edgePoint, triangle.Vertex3)
            Dim fourth As New TrianglePointIndexSet(triangle.Vertex1, innerPoint, triangle.Vertex3)
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex2, triangle.Vertex3), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex2, edgePoint), New EdgeIndexSet(edgePoint, triangle.Vertex3)})
            Return New TrianglePointIndexSet() {first, second, third, fourth}
        End If
    End Function

    ''' <summary>
    ''' Uses the same four-triangle layouts as splitTriangleInteriorToEdge with the meaning of
    ''' swapped reversed: True puts edgePoint on Vertex2–Vertex3, False on Vertex1–Vertex3.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitTriangleEdgeToInterior(ByVal triangle As TrianglePlaneIntersection, ByVal edgePoint As Int32 _
        , ByVal innerPoint As Int32, ByVal swapped As Boolean) As TrianglePointIndexSet()
        ' The True branch here builds the same triangles as the False branch of
        ' splitTriangleInteriorToEdge.
        If swapped Then
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, innerPoint)
            Dim second As New TrianglePointIndexSet(innerPoint, triangle.Vertex2, edgePoint)
            Dim third As New TrianglePointIndexSet(innerPoint, edgePoint, triangle.Vertex3)
            Dim fourth As New TrianglePointIndexSet(triangle.Vertex1, innerPoint, triangle.Vertex3)
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex2, triangle.Vertex3), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex2, edgePoint), New EdgeIndexSet(edgePoint, triangle.Vertex3)})
            Return New TrianglePointIndexSet() {first, second, third, fourth}
        Else
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, innerPoint)
            Dim second As New TrianglePointIndexSet(triangle.Vertex1, innerPoint, edgePoint)
            Dim third As New TrianglePointIndexSet(edgePoint, innerPoint, triangle.Vertex3)
            Dim fourth As New TrianglePointIndexSet(innerPoint, triangle.Vertex2, triangle.Vertex3)
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex1, triangle.Vertex3), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex1, edgePoint), New EdgeIndexSet(edgePoint, triangle.Vertex3)})
            Return New TrianglePointIndexSet() {first, second, third, fourth}
        End If
    End Function

    ''' <summary>
    ''' Splits a triangle with two inside points into five triangles. innerPoint1 is first joined to
    ''' all three vertices, and the resulting sub-triangle that holds innerPoint2 is then split into
    ''' three. No original edge is cut, so no links are recorded.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitTriangleInteriorToInterior(ByVal triangle As TrianglePlaneIntersection, ByVal innerPoint1 As Int32 _
        , ByVal innerPoint2 As Int32, ByVal swapped As Boolean) As TrianglePointIndexSet()
        ' When swapped is True, innerPoint2 is expected inside Vertex1, innerPoint1, Vertex3. When
        ' it is False, innerPoint2 is expected inside innerPoint1, Vertex2, Vertex3.
        If swapped Then
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, innerPoint1)
            Dim second As New TrianglePointIndexSet(innerPoint1, triangle.Vertex2, triangle.Vertex3)
            Dim third As New TrianglePointIndexSet(triangle.Vertex1, innerPoint1, innerPoint2)
            Dim fourth As New TrianglePointIndexSet(innerPoint2, innerPoint1, triangle.Vertex3)
            Dim fifth As New TrianglePointIndexSet(triangle.Vertex1, innerPoint2, triangle.Vertex3)
            Return New TrianglePointIndexSet() {first, second, third, fourth, fifth}
        Else
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, innerPoint1)
            Dim second As New TrianglePointIndexSet(triangle.Vertex1, innerPoint1, triangle.Vertex3)
            Dim third As New TrianglePointIndexSet(innerPoint1, triangle.Vertex2, innerPoint2)
            Dim fourth As New TrianglePointIndexSet(innerPoint1, innerPoint2, triangle.Vertex3)
            Dim fifth As New TrianglePointIndexSet(innerPoint2, triangle.Vertex2, triangle.Vertex3)
            Return New TrianglePointIndexSet() {first, second, third, fourth, fifth}
        End If
    End Function

    ''' <summary>
    ''' Splits a triangle cut by a segment between two edge points into three triangles. The segment
    ''' cuts off the corner at Vertex3, and the four-sided remainder is divided by one diagonal.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitTriangleEdgeToEdge(ByVal triangle As TrianglePlaneIntersection, ByVal edgePoint1 As Int32 _
        , ByVal edgePoint2 As Int32, ByVal swapped As Boolean) As TrianglePointIndexSet()
        ' When swapped is True, edgePoint1 lies on Vertex2–Vertex3 and edgePoint2 on
        ' Vertex1–Vertex3; the False branch has the two edges the other way round. Both cut edges
        ' get link information, each pointing to its own two pieces.
        If swapped Then
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, edgePoint1)
            Dim second As New TrianglePointIndexSet(triangle.Vertex1, edgePoint1, edgePoint2)
            Dim third As New TrianglePointIndexSet(edgePoint2, edgePoint1, triangle.Vertex3)
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex2, triangle.Vertex3), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex2, edgePoint1), New EdgeIndexSet(edgePoint1, triangle.Vertex3)})
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex1, triangle.Vertex3), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex1, edgePoint2), New EdgeIndexSet(edgePoint2, triangle.Vertex3)})
            Return New TrianglePointIndexSet() {first, second, third}
        Else
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, edgePoint1)
            Dim second As New TrianglePointIndexSet(edgePoint1, triangle.Vertex2, edgePoint2)
            Dim third As New TrianglePointIndexSet(edgePoint1, edgePoint2, triangle.Vertex3)
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex1, triangle.Vertex3), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex1, edgePoint1), New EdgeIndexSet(edgePoint1, triangle.Vertex3)})
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex2, triangle.Vertex3), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex2, edgePoint2), New EdgeIndexSet(edgePoint2, triangle.Vertex3)})
            Return New TrianglePointIndexSet() {first, second, third}
        End If
    End Function

    ''' <summary>
    ''' Splits a triangle whose Vertex1–Vertex2 edge holds edgePoint into two triangles that share
    ''' the segment from edgePoint to Vertex3.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitEdgeTriangleAtPoint(ByVal triangle As TrianglePlaneIntersection, ByVal edgePoint As Int32) As TrianglePointIndexSet()
        Dim first As New TrianglePointIndexSet(triangle.Vertex1, edgePoint, triangle.Vertex3)
        Dim second As New TrianglePointIndexSet(edgePoint, triangle.Vertex2, triangle.Vertex3)
        SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex1, triangle.Vertex2), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex1, edgePoint), New EdgeIndexSet(edgePoint, triangle.Vertex2)})
        Return New TrianglePointIndexSet() {first, second}
    End Function

    ''' <summary>
    ''' Splits a triangle whose Vertex1–Vertex2 edge holds two points into three triangles that fan
    ''' from Vertex3. When swapped is False, the points run Vertex1, edgePoint1, edgePoint2, Vertex2
    ''' along that edge; when it is True, edgePoint1 is the one nearer Vertex2. All three pieces of
    ''' the edge are linked to it.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitEdgeTriangleAtPoints(ByVal triangle As TrianglePlaneIntersection, ByVal edgePoint1 As Int32 _
        , ByVal edgePoint2 As Int32, ByVal swapped As Boolean) As TrianglePointIndexSet()
        If swapped Then
            Dim first As New TrianglePointIndexSet(edgePoint1, triangle.Vertex2, triangle.Vertex3)
            Dim second As New TrianglePointIndexSet(edgePoint2, edgePoint1, triangle.Vertex3)
            Dim third As New TrianglePointIndexSet(triangle.Vertex1, edgePoint2, triangle.Vertex3)
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex2, triangle.Vertex1), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex2, edgePoint1), New EdgeIndexSet(edgePoint1, edgePoint2), New EdgeIndexSet(edgePoint2, triangle.Vertex1)})
            Return New TrianglePointIndexSet() {first, second, third}
        Else
            Dim first As New TrianglePointIndexSet(triangle.Vertex1, edgePoint1, triangle.Vertex3)
            Dim second As New TrianglePointIndexSet(edgePoint1, edgePoint2, triangle.Vertex3)
            Dim third As New TrianglePointIndexSet(edgePoint2, triangle.Vertex2, triangle.Vertex3)
            SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex1, triangle.Vertex2), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex1, edgePoint1), New EdgeIndexSet(edgePoint1, edgePoint2), New EdgeIndexSet(edgePoint2, triangle.Vertex2)})
            Return New TrianglePointIndexSet() {first, second, third}
        End If
    End Function

    ''' <summary>
    ''' Splits a triangle with innerPoint inside it and edgePoint on Vertex1–Vertex2 into four
    ''' triangles that fan around innerPoint through Vertex1, edgePoint, Vertex2 and Vertex3.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitVertexTriangleInteriorAndEdge(ByVal triangle As TrianglePlaneIntersection, ByVal innerPoint As Int32 _
        , ByVal edgePoint As Int32) As TrianglePointIndexSet()
        Dim first As New TrianglePointIndexSet(triangle.Vertex1, innerPoint, triangle.Vertex3)
        Dim second As New TrianglePointIndexSet(triangle.Vertex1, edgePoint, innerPoint)
        Dim third As New TrianglePointIndexSet(edgePoint, triangle.Vertex2, innerPoint)
        Dim fourth As New TrianglePointIndexSet(innerPoint, triangle.Vertex2, triangle.Vertex3)
        SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex1, triangle.Vertex2), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex1, edgePoint), New EdgeIndexSet(edgePoint, triangle.Vertex2)})
        Return New TrianglePointIndexSet() {first, second, third, fourth}
    End Function

    ''' <summary>
    ''' Produces the same two triangles and the same edge link as splitEdgeTriangleAtPoint.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitVertexTriangleToEdge(ByVal triangle As TrianglePlaneIntersection, ByVal edgePoint As Int32) As TrianglePointIndexSet()
        Dim first As New TrianglePointIndexSet(triangle.Vertex1, edgePoint, triangle.Vertex3)
        Dim second As New TrianglePointIndexSet(edgePoint, triangle.Vertex2, triangle.Vertex3)
        SetTriangleLinkInformation(New EdgeIndexSet(triangle.Vertex1, triangle.Vertex2), New EdgeIndexSet() {New EdgeIndexSet(triangle.Vertex1, edgePoint), New EdgeIndexSet(edgePoint, triangle.Vertex2)})
        Return New TrianglePointIndexSet() {first, second}
    End Function

    ''' <summary>
    ''' Splits a triangle into five pieces, with innerPoint2 joined to all three vertices and to
    ''' innerPoint1. innerPoint1 sits inside Vertex1, Vertex2, innerPoint2, which it divides into
    ''' three.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitVertexTriangleAtInteriorPoints(ByVal triangle As TrianglePlaneIntersection, ByVal innerPoint1 As Int32 _
        , ByVal innerPoint2 As Int32) As TrianglePointIndexSet()
        Dim first As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, innerPoint1)
        Dim second As New TrianglePointIndexSet(triangle.Vertex1, innerPoint1, innerPoint2)
        Dim third As New TrianglePointIndexSet(innerPoint1, triangle.Vertex2, innerPoint2)
        Dim fourth As New TrianglePointIndexSet(triangle.Vertex1, innerPoint2, triangle.Vertex3)
        Dim fifth As New TrianglePointIndexSet(innerPoint2, triangle.Vertex2, triangle.Vertex3)
        Return New TrianglePointIndexSet() {first, second, third, fourth, fifth}
    End Function

    ''' <summary>
    ''' Splits a triangle into a three-triangle fan around innerPoint. No edge is cut, so no link
    ''' information is recorded.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function splitVertexTriangleToInterior(ByVal triangle As TrianglePlaneIntersection, ByVal innerPoint As Int32) As TrianglePointIndexSet()
        Dim first As New TrianglePointIndexSet(triangle.Vertex1, innerPoint, triangle.Vertex3)
        Dim second As New TrianglePointIndexSet(triangle.Vertex1, triangle.Vertex2, innerPoint)
        Dim third As New TrianglePointIndexSet(innerPoint, triangle.Vertex2, triangle.Vertex3)
        Return New TrianglePointIndexSet() {first, second, third}
    End Function

    ''' <summary>
    ''' Computes the segment where triangle1 and triangle2 overlap along their common line and
    ''' appends it to intersectionPaths. Both extents are expressed as parameters on one cutLine so they
    ''' can be compared.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub AddTrianglesCut(ByVal triangle1 As TrianglePointIndexSet, ByVal triangle2 As TrianglePointIndexSet)
        ' Triangle2 is classified against triangle1's plane first. If it does not reach that
        ' plane, or lies in it, there is no cut line and the method returns without adding
        ' anything.
        Dim plane1 As Plane3 = getTrianglePlane(triangle1)
        Dim intersection2 As TrianglePlaneIntersection = classifyTriangleAgainstPlane(triangle2, plane1)
        Dim cutLine As Line = Nothing
        Select Case intersection2.Kind
            Case TrianglePlaneIntersectionKind.None, TrianglePlaneIntersectionKind.Coplanar
                Return
        End Select

        Dim plane2 As Plane3 = getTrianglePlane(triangle2)
        Dim intersection1 As TrianglePlaneIntersection = classifyTriangleAgainstPlane(triangle1, plane2)
        If intersection1.Kind = TrianglePlaneIntersectionKind.None Then
            Return
        End If

        Dim start2 As Double, end2 As Double
        ' The Vertex1, Vertex2 and Vertex3 roles come from the classification. For
        ' CrossesTwoEdges, Vertex3 is the vertex shared by the two crossed edges. For EdgeInPlane,
        ' Vertex1–Vertex2 is the edge in the plane. For VertexInPlane, Vertex3 lies in the plane
        ' and Vertex1–Vertex2 is the edge that crosses it.
        Select Case intersection2.Kind
            Case TrianglePlaneIntersectionKind.CrossesTwoEdges
                ' Only this case uses the full line where the two planes meet. The other two cases
                ' use triangle2's own in-plane segment, with a parameter range from 0 to its
                ' Length.
                cutLine = New Line(plane2, plane1)
                start2 = Line.getSkewComponents(cutLine, New Line(newPoints(intersection2.Vertex1), newPoints(intersection2.Vertex3))).Item1
                end2 = Line.getSkewComponents(cutLine, New Line(newPoints(intersection2.Vertex2), newPoints(intersection2.Vertex3))).Item1
            Case TrianglePlaneIntersectionKind.EdgeInPlane
                Dim edgeSegment As New LineSegment(newPoints(intersection2.Vertex1), newPoints(intersection2.Vertex2))
                start2 = 0.0
                end2 = edgeSegment.Length
                cutLine = edgeSegment
            Case TrianglePlaneIntersectionKind.VertexInPlane
                Dim edgeLine As New Line(newPoints(intersection2.Vertex1), newPoints(intersection2.Vertex2))
                Dim crossing As Point3 = Intersections.LineIntersectionPoint(plane1, edgeLine)
                Dim vertexSegment As New LineSegment(newPoints(intersection2.Vertex3), crossing)
                start2 = 0.0
                end2 = vertexSegment.Length
                cutLine = vertexSegment
        End Select

        Dim start1 As Double, end1 As Double
        ' Triangle1's extent is measured on the same cutLine as triangle2's. Edges that cross the
        ' line are measured with skew components, and points that lie on it are measured by
        ' projection.
        Select Case intersection1.Kind
            Case TrianglePlaneIntersectionKind.CrossesTwoEdges
                start1 = Line.getSkewComponents(cutLine, New Line(newPoints(intersection1.Vertex1), newPoints(intersection1.Vertex3))).Item1
                end1 = Line.getSkewComponents(cutLine, New Line(newPoints(intersection1.Vertex2), newPoints(intersection1.Vertex3))).Item1
            Case TrianglePlaneIntersectionKind.EdgeInPlane
                start1 = cutLine.getProjectionComponentOf(newPoints(intersection1.Vertex1))
                end1 = cutLine.getProjectionComponentOf(newPoints(intersection1.Vertex2))
            Case TrianglePlaneIntersectionKind.VertexInPlane
                Dim edgeLine1 As New Line(newPoints(intersection1.Vertex1), newPoints(intersection1.Vertex2))
                start1 = cutLine.getProjectionComponentOf(newPoints(intersection1.Vertex3))
                end1 = Line.getSkewComponents(cutLine, edgeLine1).Item1
        End Select

        Dim turned2 As Boolean = orderInterval(start2, end2)
        Dim turned1 As Boolean = orderInterval(start1, end1)

        ' The intervals count as disjoint when they only touch within Epsilon. For example, [0, 2]
        ' and [2, 5] give 2 - Epsilon < 2, so triangles that meet at a single point record no
        ' segment.
        If end2 - Epsilon < start1 OrElse end1 - Epsilon < start2 Then
            Return
        End If
        Dim overlap As Tuple(Of Double, Double) = GetIntervalOverlap(start2, end2, start1, end1)

        ' When each triangle has an edge lying in the other's plane, the overlap runs along an
        ' edge they already share, so no new cut path is added.
        If intersection2.Kind = TrianglePlaneIntersectionKind.EdgeInPlane And intersection1.Kind = TrianglePlaneIntersectionKind.EdgeInPlane Then
            Return
        End If
        intersectionPaths.Add(New PiecewiseLinearPath3(New Point3() {cutLine.getPointAt(overlap.Item1), cutLine.getPointAt(overlap.Item2)}))
    End Sub

    ''' <summary>
    ''' Returns the common part of two intervals as the later start and the earlier end, after
    ''' ordering each interval. For example, [0, 4] and [3, 1] give (1, 3). The result is a real
    ''' interval only if the inputs overlap; otherwise Item1 exceeds Item2. When the two starts are
    ''' equal, start1 is used, which has the same value.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function GetIntervalOverlap(ByVal start1 As Double, ByVal end1 As Double, ByVal start2 As Double, ByVal end2 As Double) As Tuple(Of Double, Double)
        Dim temp1 As Double, temp2 As Double
        If start1 > end1 Then
            temp1 = start1
            start1 = end1
            end1 = temp1
        End If
        If start2 > end2 Then
            temp2 = start2
            start2 = end2
            end2 = temp2
        End If
        Dim secondStartsLater As Boolean = start1 < start2

        If secondStartsLater Then
            If end1 < end2 Then
                Return New Tuple(Of Double, Double)(start2, end1)
            Else
                Return New Tuple(Of Double, Double)(start2, end2)
            End If
        Else
            If end1 < end2 Then
                Return New Tuple(Of Double, Double)(start1, end1)
            Else
                Return New Tuple(Of Double, Double)(start1, end2)
            End If
        End If
    End Function
End Class
End Namespace
