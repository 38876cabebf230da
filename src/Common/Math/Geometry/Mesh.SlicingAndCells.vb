Namespace Common.Math.Geometry
Partial Public Class Mesh

    ''' <summary>
    ''' A cell holding more triangles than this is split into its eight sub cells, at most
    ''' MaxCellDepth levels down from the root cell.
    ''' </summary>
    Private Const MaxCellTriangles As Integer = 16
    Private Const MaxCellDepth As Integer = 8

    ''' <summary>
    ''' Triangles whose cuts findSelfIntersections has already taken, so that each pair is cut once.
    ''' </summary>
    Private Shared cutTriangles As HashSet(Of TrianglePointIndexSet)

    Public Property ImportedColor As Color
    Public Property Tag As String

    Public Sub New(points As IEnumerable(Of Point3), triangles As IEnumerable(Of TrianglePointIndexSet))
        _points = points.ToArray()
        _triangleIndices = triangles.ToArray()
    End Sub

    Public ReadOnly Property points As Point3()
        Get
            Return _points
        End Get
    End Property

    Public ReadOnly Property triangleIndices As TrianglePointIndexSet()
        Get
            Return _triangleIndices
        End Get
    End Property

    ''' <summary>
    ''' The two extremities of the axis-aligned box around the points (minimum, maximum).
    ''' </summary>
    Public ReadOnly Property BoundingBox As Tuple(Of Point3, Point3)
        Get
            Return _points.boundingBox()
        End Get
    End Property

    ''' <summary>
    ''' Bounds of the points; a mesh without points reaches from +Infinity to -Infinity.
    ''' </summary>
    Public ReadOnly Property XMin As Double
        Get
            Return BoundingBox.Item1.x
        End Get
    End Property

    Public ReadOnly Property XMax As Double
        Get
            Return BoundingBox.Item2.x
        End Get
    End Property

    Public ReadOnly Property YMin As Double
        Get
            Return BoundingBox.Item1.y
        End Get
    End Property

    Public ReadOnly Property YMax As Double
        Get
            Return BoundingBox.Item2.y
        End Get
    End Property

    Public ReadOnly Property ZMin As Double
        Get
            Return BoundingBox.Item1.z
        End Get
    End Property

    Public ReadOnly Property ZMax As Double
        Get
            Return BoundingBox.Item2.z
        End Get
    End Property

    Public Interface ITriangleForPoints
    End Interface

    ''' <summary>
    ''' A new mesh with every point transformed; triangles, colour and tag are kept.
    ''' </summary>
    Public Function transform(transformation As Double(,)) As Mesh
        Return New Mesh(_points.Select(Function(p) p.transform(transformation)), _triangleIndices) With {.ImportedColor = ImportedColor, .Tag = Tag}
    End Function

    ''' <summary>
    ''' The segments where the triangles meet the plane, at most one per triangle.
    ''' </summary>
    Public Function getSegments(plane As Plane3) As List(Of LineSegment)
        Return intersect(plane, False)
    End Function

    ''' <summary>
    ''' The segments where the triangles meet the plane, at most one per triangle. With halfOpen,
    ''' a vertex within Epsilon of the plane counts as lying above it, so a surface crossing the
    ''' plane gives each crossing once and a triangle only touching the plane gives none; otherwise
    ''' such a triangle gives its edge on the plane, and coplanar triangles are skipped either way.
    ''' </summary>
    Public Function intersect(plane As Plane3, halfOpen As Boolean) As List(Of LineSegment)
        Dim result As New List(Of LineSegment)
        For Each t As TrianglePointIndexSet In _triangleIndices
            Dim p As Point3() = {_points(t.P1), _points(t.P2), _points(t.P3)}
            Dim d As Double() = {plane.signedDistanceTo(p(0)), plane.signedDistanceTo(p(1)), plane.signedDistanceTo(p(2))}
            Dim crossings As New List(Of Point3)
            For i As Integer = 0 To 2
                If System.Math.Abs(d(i)) < Epsilon Then d(i) = If(halfOpen, Epsilon, 0)
            Next
            If d(0) = 0 AndAlso d(1) = 0 AndAlso d(2) = 0 Then Continue For
            For i As Integer = 0 To 2
                Dim j As Integer = (i + 1) Mod 3
                If d(i) = 0 Then
                    crossings.Add(p(i))
                ElseIf d(j) <> 0 AndAlso (d(i) > 0) <> (d(j) > 0) Then
                    crossings.Add(p(i) + (d(i) / (d(i) - d(j))) * (p(j) - p(i)))
                End If
            Next
            If crossings.Count = 2 Then result.Add(New LineSegment(crossings(0), crossings(1)))
        Next
        Return result
    End Function

#Region "Cells of the self-intersection search"

    Private Function triangleOverlapsCell(triangle As TrianglePointIndexSet, cell As octreebound) As Boolean
        Dim p As Point3() = {_points(triangle.P1), _points(triangle.P2), _points(triangle.P3)}
        Return intervalsOverlap(p.Min(Function(q) q.x), p.Max(Function(q) q.x), cell.xmin, cell.xmax) AndAlso
               intervalsOverlap(p.Min(Function(q) q.y), p.Max(Function(q) q.y), cell.ymin, cell.ymax) AndAlso
               intervalsOverlap(p.Min(Function(q) q.z), p.Max(Function(q) q.z), cell.zmin, cell.zmax)
    End Function

    ''' <summary>
    ''' Puts the triangle into every leaf below node whose cell its bounding box meets.
    ''' </summary>
    Private Sub CellSplitMeshInTriangleideCell(triangle As TrianglePointIndexSet, node As OctreeNode, cell As octreebound, depth As Integer)
        If node.children Is Nothing Then
            If node.triangles Is Nothing Then node.triangles = New List(Of TrianglePointIndexSet)
            node.triangles.Add(triangle)
            Return
        End If
        For i As Integer = 0 To 7
            Dim subCell As octreebound = cell.getSubCube(i)
            If triangleOverlapsCell(triangle, subCell) Then CellSplitMeshInTriangleideCell(triangle, node.children(i), subCell, depth + 1)
        Next
    End Sub

    ''' <summary>
    ''' Splits every leaf holding more than MaxCellTriangles triangles into eight, unless every sub
    ''' cell would still hold all of them.
    ''' </summary>
    Private Sub CellProcessMesh(node As OctreeNode, cell As octreebound, Optional depth As Integer = 0)
        If depth = 0 Then cutTriangles = New HashSet(Of TrianglePointIndexSet)
        If node.children Is Nothing Then
            If node.triangles Is Nothing OrElse node.triangles.Count <= MaxCellTriangles OrElse depth >= MaxCellDepth Then Return
            Dim contents As List(Of TrianglePointIndexSet) = node.triangles
            node.triangles = Nothing
            node.children = New OctreeNode(7) {}
            For i As Integer = 0 To 7
                node.children(i) = New OctreeNode()
            Next
            For Each t As TrianglePointIndexSet In contents
                CellSplitMeshInTriangleideCell(t, node, cell, depth)
            Next
            If node.children.All(Function(c) c.triangles IsNot Nothing AndAlso c.triangles.Count = contents.Count) Then
                node.children = Nothing
                node.triangles = contents
                Return
            End If
            splitNumber += 1
        End If
        For i As Integer = 0 To 7
            CellProcessMesh(node.children(i), cell.getSubCube(i), depth + 1)
        Next
    End Sub

    ''' <summary>
    ''' The other triangles that share a leaf with the triangle, each once; splitPtIndexSets holds
    ''' those already found for it.
    ''' </summary>
    Private Sub collectTrianglesInSameCells(triangle As TrianglePointIndexSet, node As OctreeNode, cell As octreebound, others As List(Of TrianglePointIndexSet))
        If node.children Is Nothing Then
            If node.triangles Is Nothing OrElse Not node.triangles.Contains(triangle) Then Return
            For Each other As TrianglePointIndexSet In node.triangles
                If Not other.Equals(triangle) AndAlso splitPtIndexSets.Add(other) Then others.Add(other)
            Next
            Return
        End If
        For i As Integer = 0 To 7
            Dim subCell As octreebound = cell.getSubCube(i)
            If triangleOverlapsCell(triangle, subCell) Then collectTrianglesInSameCells(triangle, node.children(i), subCell, others)
        Next
    End Sub

    ''' <summary>
    ''' Adds to intersectionPaths the cut of the triangle with each triangle sharing a cell with it.
    ''' </summary>
    Private Sub CellIntersectWithOtherTrianglesInSameCells(triangle As TrianglePointIndexSet, node As OctreeNode, cell As octreebound)
        Dim others As New List(Of TrianglePointIndexSet)
        collectTrianglesInSameCells(triangle, node, cell, others)
        For Each other As TrianglePointIndexSet In others
            If Not cutTriangles.Contains(other) Then AddTrianglesCut(triangle, other)
        Next
        cutTriangles.Add(triangle)
    End Sub

    ''' <summary>
    ''' Cuts the pieces of the triangle in tempNewPtIndexSets along each triangle sharing a cell
    ''' with it. Every piece stands for the triangle in ptIndexSetsToSplitPtIndexSets, so points
    ''' cached against the triangle are found again.
    ''' </summary>
    Private Sub CellSplitWithTrianglesInSameCells(triangle As TrianglePointIndexSet, node As OctreeNode, cell As octreebound)
        Dim others As New List(Of TrianglePointIndexSet)
        collectTrianglesInSameCells(triangle, node, cell, others)
        For Each other As TrianglePointIndexSet In others
            Dim pieces As New List(Of TrianglePointIndexSet)
            For Each piece As TrianglePointIndexSet In tempNewPtIndexSets
                Dim cut As TrianglePointIndexSet() = splitTriangleByTriangle(other, piece)
                If cut Is Nothing Then
                    pieces.Add(piece)
                    Continue For
                End If
                For Each part As TrianglePointIndexSet In cut
                    If Not part.Equals(triangle) AndAlso Not ptIndexSetsToSplitPtIndexSets.ContainsKey(part) Then ptIndexSetsToSplitPtIndexSets.Add(part, triangle)
                Next
                pieces.AddRange(cut)
            Next
            tempNewPtIndexSets = pieces
        Next
    End Sub

    Private Function getTrianglePlane(triangle As TrianglePointIndexSet) As Plane3
        Dim p1 As Point3 = newPoints(triangle.P1)
        Return New Plane3(p1, (newPoints(triangle.P2) - p1).crossProduct(newPoints(triangle.P3) - p1).norm())
    End Function

#End Region

    ''' <summary>
    ''' Maps each edge to the triangles that use it, whichever way round they walk it.
    ''' </summary>
    Private Function getEdgeTriangles() As Dictionary(Of Edge, List(Of Integer))
        Dim result As New Dictionary(Of Edge, List(Of Integer))
        For i As Integer = 0 To _triangleIndices.Count - 1
            Dim t As TrianglePointIndexSet = _triangleIndices(i)
            For Each e As Edge In {New Edge(t.P1, t.P2), New Edge(t.P2, t.P3), New Edge(t.P3, t.P1)}
                If Not result.ContainsKey(e) Then result.Add(e, New List(Of Integer))
                result(e).Add(i)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Triangles joined at an edge meet only along it, so checkTrianglePair has nothing to record.
    ''' </summary>
    Private Sub handleSharedEdge(first As TrianglePointIndexSet, firstStart As Integer, firstEnd As Integer, second As TrianglePointIndexSet, secondStart As Integer, secondEnd As Integer)
    End Sub

    ''' <summary>
    ''' checkTrianglePair keeps no result for triangles joined at a vertex either.
    ''' </summary>
    Private Sub handleSharedVertex(first As TrianglePointIndexSet, firstVertex As Integer, second As TrianglePointIndexSet, secondVertex As Integer)
    End Sub

End Class

''' <summary>
''' Key of the point where two edges cross; the order of the edges does not matter.
''' </summary>
Friend Structure SubsequentIndeces
    Private ReadOnly _first, _second As EdgeIndexSet

    Public Sub New(first As EdgeIndexSet, second As EdgeIndexSet)
        _first = first
        _second = second
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is SubsequentIndeces Then Return False
        Dim other As SubsequentIndeces = DirectCast(obj, SubsequentIndeces)
        Return (_first.Equals(other._first) AndAlso _second.Equals(other._second)) OrElse (_first.Equals(other._second) AndAlso _second.Equals(other._first))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _first.GetHashCode() Xor _second.GetHashCode()
    End Function
End Structure
End Namespace
