Imports ClipperLib
Imports ZaltaLor.Common.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Common.Math.Geometry
Partial Module BooleanGeometry

    ''' <summary>
    ''' Coordinates are scaled by 100000 and held as integers, giving a resolution of 0.00001
    ''' drawing units; for example 1.5 becomes 150000. Offset distances use the same factor so they
    ''' stay in the units of the points.
    ''' </summary>
    Const CLIPPER_MULTIPLIER As Integer = 1000 * 100

    ''' <summary>
    ''' Returns the intersection between two polygons.
    ''' </summary>
    ''' <param name="polygonA"></param>
    ''' <param name="polygonB"></param>
    ''' <returns></returns>
    Public Function Intersection(polygonA As PolygonF, polygonB As PolygonF) As List(Of PolygonF)

        ' Any missing input gives an empty list.
        If polygonA Is Nothing OrElse polygonB Is Nothing Then Return New List(Of PolygonF)

        Dim pointsA As List(Of IntPoint) = ToClipperIntPoint(polygonA)
        Dim pointsB As List(Of IntPoint) = ToClipperIntPoint(polygonB)

        Dim listPolygons As List(Of PolygonF) = ToPolygons(Clip(pointsA, pointsB))

        Return listPolygons
    End Function

    ''' <summary>
    ''' Returns the parts of a line segment that lie inside a polygon.
    ''' 
    ''' Keeps input line order
    ''' </summary>
    ''' <param name="polygon"></param>
    ''' <param name="lineSegm"></param>
    ''' <returns></returns>
    Public Function Intersection(polygon As PolygonF, lineSegm As LineSegmentF) As List(Of LineSegmentF)
        If polygon Is Nothing Then Return New List(Of LineSegmentF)
        ' A NaN endpoint cannot be scaled to integer coordinates, so such a segment yields no
        ' parts.
        If Single.IsNaN(lineSegm.P1.X) OrElse Single.IsNaN(lineSegm.P1.Y) Then Return New List(Of LineSegmentF)
        If Single.IsNaN(lineSegm.P2.X) OrElse Single.IsNaN(lineSegm.P2.Y) Then Return New List(Of LineSegmentF)

        Dim pointsA As List(Of IntPoint) = ToClipperIntPoint(polygon)
        Dim pointsB As List(Of IntPoint) = ToClipperIntPoint(lineSegm)

        Dim lineSegmIntersection As List(Of LineSegmentF) = ToLineSegment(ClipLine(pointsA, pointsB))

        Return lineSegmIntersection
    End Function

    ''' <summary>
    ''' Returns the result of the fusion of all the input complex polygons.
    ''' </summary>
    ''' <param name="inputComplexPolygons"></param>
    ''' <returns></returns>
    Public Function Fuse(inputComplexPolygons As List(Of ComplexPolygonF)) As List(Of ComplexPolygonF)

        If inputComplexPolygons Is Nothing Then Return New List(Of ComplexPolygonF)

        'Get all polygons
        Dim listPolygons As New List(Of ComplexPolygonExt)
        For Each complexPoly As ComplexPolygonF In inputComplexPolygons
            ' One complex polygon can turn into several once its holes are subtracted, hence
            ' AddRange.
            listPolygons.AddRange(ToPolygons(complexPoly))
        Next

        'Merge polygon
        Dim resultingPolygonsList As List(Of ComplexPolygonExt) = FuseComplexPoly(listPolygons)

        'Convert
        Dim resultingComplexPolygonFList As New List(Of ComplexPolygonF)
        For Each polygonExt As ComplexPolygonExt In resultingPolygonsList
            resultingComplexPolygonFList.Add(ToComplexPoly(polygonExt))
        Next

        Return resultingComplexPolygonFList
    End Function

    ''' <summary>
    ''' Returns the difference between two polygons (polygonA - polygonB).
    ''' </summary>
    ''' <param name="polygonA"></param>
    ''' <param name="polygonB"></param>
    ''' <returns></returns>
    Public Function Difference(polygonA As PolygonF, polygonB As PolygonF) As List(Of ComplexPolygonF)

        If polygonA Is Nothing OrElse polygonB Is Nothing Then Return New List(Of ComplexPolygonF)

        Dim pointsA As List(Of IntPoint) = ToClipperIntPoint(polygonA)
        Dim pointsB As List(Of IntPoint) = ToClipperIntPoint(polygonB)

        Dim differenceResult As List(Of ComplexPolygonExt) = ClipDifference(pointsA, pointsB)

        Return differenceResult.Select(Function(poly) ToComplexPoly(poly)).ToList()
    End Function

    ''' <summary>
    ''' Returns the exclusive or of two lists of complex polygons.
    ''' The result covers the area covered by exactly one of the two inputs.
    ''' </summary>
    ''' <param name="inputComplexPolygonsA"></param>
    ''' <param name="inputComplexPolygonsB"></param>
    ''' <returns></returns>
    Public Function SymmetricDifference(inputComplexPolygonsA As List(Of ComplexPolygonF),
                          inputComplexPolygonsB As List(Of ComplexPolygonF)) _
                                As List(Of ComplexPolygonF)

        If inputComplexPolygonsA Is Nothing OrElse inputComplexPolygonsB Is Nothing Then Return New List(Of ComplexPolygonF)

        Dim polygonsExtListA As New List(Of ComplexPolygonExt)
        For Each complexPolygonA As ComplexPolygonF In inputComplexPolygonsA
            polygonsExtListA.AddRange(ToPolygons(complexPolygonA))
        Next

        Dim polygonsExtListB As New List(Of ComplexPolygonExt)
        For Each complexPolygonB As ComplexPolygonF In inputComplexPolygonsB
            polygonsExtListB.AddRange(ToPolygons(complexPolygonB))
        Next

        'Get the exclusive or as complexPolygonExt
        Dim complexPolygonExtResult As List(Of ComplexPolygonExt) = XorComplexPoly(polygonsExtListA, polygonsExtListB)

        'Convert the complexPolygonExt to complexPolygonF
        Dim resultingComplexPolygonF As New List(Of ComplexPolygonF)
        For Each complexPolygFExt As ComplexPolygonExt In complexPolygonExtResult
            resultingComplexPolygonF.Add(ToComplexPoly(complexPolygFExt))
        Next

        Return resultingComplexPolygonF
    End Function

    ''' <summary>
    ''' Return the polygon offset of distance offset
    ''' </summary>
    ''' <param name="polygon"></param>
    ''' <param name="offsetDist"></param>
    ''' <returns></returns>
    Public Function Offset(polygon As PolygonF, offsetDist As Double) _
        As List(Of PolygonF)

        Dim polygonExtList As List(Of IntPoint) = ToClipperIntPoint(polygon)
        Dim polygonFList As List(Of PolygonF) = ToPolygons(ExecuteOffset(polygonExtList, offsetDist))

        Return polygonFList
    End Function

    ''' <summary>
    ''' Return the polygon offset of distance offset
    ''' </summary>
    ''' <param name="complexPoly"></param>
    ''' <param name="distance"></param>
    ''' <returns></returns>
    Public Function Offset(complexPoly As ComplexPolygonF, distance As Double) _
        As List(Of ComplexPolygonF)

        ' NaN cannot be scaled to integer units, so a NaN distance gives an empty list.
        If Double.IsNaN(distance) Then Return New List(Of ComplexPolygonF)

        Dim polygonsExtList As List(Of ComplexPolygonExt) = ToPolygons(complexPoly)
        Dim resultComplexPolyF As New List(Of ComplexPolygonF)
        For Each polygonsExt As ComplexPolygonExt In polygonsExtList
            Dim offsetResult As List(Of ComplexPolygonExt) = ExecuteOffset(polygonsExt, distance)
            For Each offsetPolygonExt As ComplexPolygonExt In offsetResult
                resultComplexPolyF.Add(ToComplexPoly(offsetPolygonExt))
            Next
        Next

        Return resultComplexPolyF
    End Function

    ''' <summary>
    ''' Return whether the target point is inside the polygon.
    ''' A point on the edge counts as inside only when includeEdgeCollisions is true.
    ''' </summary>
    ''' <param name="polygonA"></param>
    ''' <param name="targetPoint"></param>
    ''' <param name="includeEdgeCollisions"></param>
    ''' <returns></returns>
    Public Function Contains(polygonA As PolygonF, targetPoint As PointF,
                             includeEdgeCollisions As Boolean) As Boolean
        Dim polygoneExtA As List(Of IntPoint) = ToClipperIntPoint(polygonA)
        Dim clipperTargetPoint As IntPoint = ToClipperIntPoint(targetPoint)

        Dim containsResult As Boolean = ContainsFunction(polygoneExtA, clipperTargetPoint,
                                                includeEdgeCollisions)
        Return containsResult
    End Function

    Private Function ContainsFunction(polygon As List(Of IntPoint), point As IntPoint,
                                      includeEdgeCollisions As Boolean) As Boolean
        ' Clipper reports 1 for inside, 0 for outside and -1 for a point on the boundary.
        Dim pointLocation As Integer = Clipper.PointInPolygon(point, polygon)
        If pointLocation = 1 Then
            Return True
        ElseIf pointLocation = -1 Then
            Return includeEdgeCollisions
        Else
            Return False
        End If
    End Function

    Private Function ClipDifference(points As List(Of IntPoint), clipPoints As List(Of IntPoint)) _
        As List(Of ComplexPolygonExt)
        Dim tree As New PolyTree
        Dim engine As New Clipper()

        engine.AddPath(clipPoints, PolyType.ptClip, True)
        engine.AddPath(points, PolyType.ptSubject, True)

        ' Subject is A and clip is B, so the result is A minus B. Even-odd filling only matters
        ' for self-intersecting input, where areas enclosed twice count as outside.
        engine.Execute(ClipType.ctDifference, tree, PolyFillType.pftEvenOdd, PolyFillType.pftEvenOdd)

        Return ToComplexList(tree)
    End Function

    Private Function ClipLine(points As List(Of IntPoint), linePoints As List(Of IntPoint)) _
        As List(Of List(Of IntPoint))
        Dim tree As New PolyTree
        Dim engine As New Clipper()
        engine.AddPath(points, PolyType.ptClip, True)
        ' Open paths may only be subject paths, and their result is only returned through a
        ' PolyTree, so the line goes in as an open subject and the tree is searched for open
        ' nodes.
        engine.AddPath(linePoints, PolyType.ptSubject, False)

        engine.Execute(ClipType.ctIntersection, tree, PolyFillType.pftEvenOdd, PolyFillType.pftEvenOdd)
        Return ToOpenPaths(tree)
    End Function

    Private Function XorComplexPoly(complexPolyListA As List(Of ComplexPolygonExt), complexPolyListB As List(Of ComplexPolygonExt)) _
        As List(Of ComplexPolygonExt)
        Dim tree As New PolyTree
        Dim engine As New Clipper()

        For Each complexPoly As ComplexPolygonExt In complexPolyListA
            ' Holes go in as subject paths beside their outer border, so under non-zero filling
            ' they cut area out only because ToPolygons already gave them the opposite winding; a
            ' hole wound like its outer border would be filled in.
            engine.AddPath(complexPoly.Points, PolyType.ptSubject, True)
            engine.AddPaths(complexPoly.ComplexPolyHoles, PolyType.ptSubject, True)
        Next

        For Each complexPoly As ComplexPolygonExt In complexPolyListB
            engine.AddPath(complexPoly.Points, PolyType.ptClip, True)
            engine.AddPaths(complexPoly.ComplexPolyHoles, PolyType.ptClip, True)
        Next

        ' Within each side the non-zero fill merges overlapping polygons, so an area covered twice
        ' by A still counts once against B.
        engine.Execute(ClipType.ctXor, tree, PolyFillType.pftNonZero, PolyFillType.pftNonZero)

        Return ToComplexList(tree)
    End Function

    Private Function ExecuteOffset(polygonExt As List(Of IntPoint), offsetDist As Double) _
        As List(Of List(Of IntPoint))

        Dim polygonExtList As New List(Of List(Of IntPoint))

        'Hard-coding the initial values (both arcTolerance and miterLimit)
        Dim co As New ClipperOffset(2, 0.25)
        co.AddPath(polygonExt, JoinType.jtRound, EndType.etClosedPolygon)
        ' The distance is scaled like the points, for example 0.5 becomes 50000. A positive
        ' distance grows the outline, a negative one shrinks it.
        co.Execute(polygonExtList, offsetDist * CLIPPER_MULTIPLIER)
        Return polygonExtList
    End Function

    Private Function ExecuteOffset(complexPoly As ComplexPolygonExt, offsetDist As Double) _
        As List(Of ComplexPolygonExt)

        Dim tree As New PolyTree

        'Hard-coding the initial values (both arcTolerance and miterLimit)
        Dim co As New ClipperOffset(2, 0.25)
        co.AddPath(complexPoly.Points, JoinType.jtRound, EndType.etClosedPolygon)
        ' Holes are offset in the same pass and are wound opposite to the outer border, so a
        ' distance that grows the outer border shrinks the holes.
        co.AddPaths(complexPoly.ComplexPolyHoles, JoinType.jtRound, EndType.etClosedPolygon)
        co.Execute(tree, offsetDist * CLIPPER_MULTIPLIER)

        Return ToComplexList(tree)
    End Function

    ''' <summary>
    ''' Clip polygons with lib clipper function and returns a complexPolygExt list of fusioned polygons
    ''' </summary>
    ''' <param name="complexPolyList"></param>
    ''' <returns></returns>
    Private Function FuseComplexPoly(ByVal complexPolyList As List(Of ComplexPolygonExt)) _
        As List(Of ComplexPolygonExt)
        Dim tree As New PolyTree
        Dim engine As New Clipper()

        'Load points in form of clipper list of points
        For Each complexPoly As ComplexPolygonExt In complexPolyList
            ' Same rule as the exclusive or: holes cancel only because the ClipToTree output winds
            ' them opposite to their outer border.
            engine.AddPath(complexPoly.Points, PolyType.ptSubject, True)
            engine.AddPaths(complexPoly.ComplexPolyHoles, PolyType.ptSubject, True)
        Next

        'Union is executed with this options
        engine.Execute(ClipType.ctUnion, tree, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Return ToComplexList(tree)
    End Function

    ''' <summary>
    ''' Returns clipper resulting polyTree structure of the outer border minus its holes
    ''' </summary>
    ''' <param name="points"></param>
    ''' <param name="listOfClipPoints"></param>
    ''' <returns></returns>
    Private Function ClipToTree(points As List(Of IntPoint), listOfClipPoints As List(Of List(Of IntPoint))) _
        As PolyTree
        Dim polySolution As New PolyTree

        Dim engine As New Clipper()
        engine.AddPath(points, PolyType.ptSubject, True)

        'Add every pathHole
        engine.AddPaths(listOfClipPoints, PolyType.ptClip, True)

        'Operation is executed with this options
        engine.Execute(ClipType.ctDifference, polySolution, PolyFillType.pftNonZero, PolyFillType.pftNonZero)

        Return polySolution
    End Function

    Private Function Clip(points As List(Of IntPoint),
                          clipPoints As List(Of IntPoint)) _
                            As List(Of List(Of IntPoint))
        Dim paths As New List(Of List(Of IntPoint))

        Dim engine As New Clipper()
        engine.AddPath(points, PolyType.ptClip, True)
        engine.AddPath(clipPoints, PolyType.ptSubject, True)

        'Operation is executed with this options
        engine.Execute(ClipType.ctIntersection, paths, PolyFillType.pftEvenOdd, PolyFillType.pftEvenOdd)
        Return paths
    End Function

    Private Function ToClipperIntPoint(point As PointF) _
        As IntPoint
        'Multiplied by a value for increasing dec precision, after that converted to long in clipper function 
        Dim clipperPoint As New IntPoint(Convert.ToDouble(point.X) * CLIPPER_MULTIPLIER, Convert.ToDouble(point.Y) * CLIPPER_MULTIPLIER)
        Return clipperPoint
    End Function

    Private Function ToClipperIntPoint(polyg As PolygonF) _
        As List(Of IntPoint)
        Dim listIntPoint As New List(Of IntPoint)

        ' A missing polygon becomes an empty path, so it behaves as a polygon with no points
        ' instead of throwing here.
        If polyg Is Nothing Then Return listIntPoint

        For Each point As PointF In polyg.Points
            Dim clipperPoint As IntPoint = ToClipperIntPoint(point)
            listIntPoint.Add(clipperPoint)
        Next

        Return listIntPoint
    End Function

    Private Function ToPolygons(complexPoly As ComplexPolygonF) As List(Of ComplexPolygonExt)
        Dim outterBorderPoints As List(Of IntPoint) = ToClipperIntPoint(complexPoly.OutsidePolygon)
        Dim pathHolesList As New List(Of List(Of IntPoint))

        For Each polyg As PolygonF In complexPoly.PolygonHoles
            pathHolesList.Add(ToClipperIntPoint(polyg))
        Next

        ' Subtracting the holes as clip paths removes them whatever their winding, and the tree
        ' gives outer borders and holes opposite windings, which the later non-zero fills rely on.
        ' One input can come out as several polygons.
        Dim tree As PolyTree = ClipToTree(outterBorderPoints, pathHolesList)
        Return ToComplexList(tree)
    End Function

    Private Function ToClipperIntPoint(inputLine As LineSegmentF) _
        As List(Of IntPoint)

        Dim listPoints As New List(Of IntPoint)
        listPoints.Add(ToClipperIntPoint(inputLine.P1))
        listPoints.Add(ToClipperIntPoint(inputLine.P2))
        Return listPoints
    End Function

    Private Function ToPointF(point As IntPoint) As PointF
        ' Undoes the scaling, for example 150000 becomes 1.5.
        Dim convertedPoint As New PointF(Convert.ToSingle(Convert.ToDouble(point.X)) / CLIPPER_MULTIPLIER,
                                         Convert.ToSingle(Convert.ToDouble(point.Y) / CLIPPER_MULTIPLIER))
        Return convertedPoint
    End Function

    ''' <summary>
    ''' Convert the input list to polygonF.
    ''' This function is typically used to manage those the list returning by Clip, which represent the shape as line in the space.
    ''' </summary>
    ''' <param name="points"></param>
    ''' <returns></returns>
    Private Function ToPolygon(points As List(Of IntPoint)) _
        As PolygonF
        Dim pointList As New List(Of PointF)
        For Each point As IntPoint In points
            Dim convertedPoint As PointF = ToPointF(point)
            pointList.Add(convertedPoint)
        Next

        Return New PolygonF(pointList)
    End Function

    ''' <summary>
    ''' Convert the input list to a list of polygonF.
    ''' This function is typically used to manage those the list returning by Clip, which represent the shape as line in the space.
    ''' </summary>
    ''' <param name="listSolutionPoints"></param>
    ''' <returns></returns>
    Private Function ToPolygons(listSolutionPoints As List(Of List(Of IntPoint))) _
        As List(Of PolygonF)

        Dim polygonsList As New List(Of PolygonF)
        For Each listPoints As List(Of IntPoint) In listSolutionPoints
            Dim polygon As PolygonF = ToPolygon(listPoints)
            polygonsList.Add(polygon)
        Next
        Return polygonsList
    End Function

    Private Function ToComplexPoly(complexPolyExt As ComplexPolygonExt) As ComplexPolygonF
        ' Holes come from the clipping result, so their order and count need not match the
        ' original input.
        Dim outterBorderPoints As PolygonF = ToPolygon(complexPolyExt.Points)

        Dim verifListTemp As New List(Of PolygonF)
        For Each polygon As List(Of IntPoint) In complexPolyExt.ComplexPolyHoles
            verifListTemp.Add(ToPolygon(polygon))
        Next

        Dim complexPoly As New ComplexPolygonF(outterBorderPoints, verifListTemp)

        Return complexPoly
    End Function

    ''' <summary>
    ''' Convert polygon lineExt type to lineF polygonF type checking the number of points.
    ''' Valid if it's an open line or closed <br/>
    ''' Open line ---> 2 Points. <br/>
    ''' Closed Line ---> X Points.
    ''' </summary>
    ''' <param name="listOfIntPoints"></param>
    ''' <returns></returns>
    Private Function ToLineSegment(listOfIntPoints As List(Of IntPoint)) _
        As LineSegmentF

        ' A clipped two-point segment comes back as two-point open paths; any count other than two
        ' or zero is rejected.
        If listOfIntPoints.Count <> 2 AndAlso
            listOfIntPoints.Count <> 0 Then Throw New ArgumentException("Error: Expected Open line, but but a closed polygon detected.")

        Dim listPoints As New List(Of PointF)
        For Each point As IntPoint In listOfIntPoints
            Dim convertedPoint As PointF = ToPointF(point)
            listPoints.Add(convertedPoint)
        Next

        Return New LineSegmentF(listPoints.First, listPoints.Last)
    End Function

    ''' <summary>
    ''' Convert the input list to a list of line segments.
    ''' This function is typically used to manage those the list returning by Clip, which represent the shape as line in the space.
    ''' </summary>
    ''' <param name="eachDiffPath"></param>
    ''' <returns></returns>
    Private Function ToLineSegment(eachDiffPath As List(Of List(Of IntPoint))) _
        As List(Of LineSegmentF)
        Dim borderLineList As New List(Of LineSegmentF)
        For Each listPoints As List(Of IntPoint) In eachDiffPath
            Dim lineSegmF As LineSegmentF = ToLineSegment(listPoints)
            borderLineList.Add(lineSegmF)
        Next
        Return borderLineList
    End Function

    Private Function ToComplexList(tree As PolyTree) As List(Of ComplexPolygonExt)
        Dim complexPolyExtList As New List(Of ComplexPolygonExt)
        ' Outer borders are read with their direct holes. An island inside a hole is a deeper
        ' node and is queued as an outer border of its own.
        Dim pendingNodes As New Queue(Of PolyNode)(tree.Childs)
        While pendingNodes.Count > 0
            Dim node As PolyNode = pendingNodes.Dequeue()
            Dim outerPoints As List(Of IntPoint) = node.Contour
            Dim holes As New List(Of List(Of IntPoint))
            For Each holeNode As PolyNode In node.Childs
                holes.Add(holeNode.Contour)
                For Each islandNode As PolyNode In holeNode.Childs
                    pendingNodes.Enqueue(islandNode)
                Next
            Next
            complexPolyExtList.Add(New ComplexPolygonExt(outerPoints, holes))
        End While
        Return complexPolyExtList
    End Function

    Private Function ToOpenPaths(tree As PolyTree) As List(Of List(Of IntPoint))
        Dim openPaths As New List(Of List(Of IntPoint))
        ' Open result paths sit only at the top level of the tree, so the direct children are
        ' enough.
        For Each node As PolyNode In tree.Childs
            If node.IsOpen Then openPaths.Add(node.Contour)
        Next
        Return openPaths
    End Function

    Private Class ComplexPolygonExt
        Private _points As List(Of IntPoint)
        Private _complexPolyHoles As List(Of List(Of IntPoint))

        Public Sub New(outerPoints As List(Of IntPoint), holes As List(Of List(Of IntPoint)))
            _points = outerPoints
            _complexPolyHoles = holes
        End Sub

        Public ReadOnly Property Points As List(Of IntPoint)
            Get
                Return _points
            End Get
        End Property

        Public ReadOnly Property ComplexPolyHoles As List(Of List(Of IntPoint))
            Get
                ' Created on first read so AddPaths and the loops over holes never receive
                ' Nothing.
                If _complexPolyHoles Is Nothing Then _complexPolyHoles = New List(Of List(Of IntPoint))
                Return _complexPolyHoles
            End Get
        End Property
    End Class

    End Module
End Namespace
