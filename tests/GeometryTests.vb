Imports System.Drawing
Imports System.Threading
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.NumericalMethods

<Collection("Licensed")>
Public Class GeometryTests

  Private Shared Function Square(x As Single, y As Single, side As Single) As PolygonF
    Return New PolygonF(New List(Of PointF) From {New PointF(x, y), New PointF(x + side, y), New PointF(x + side, y + side), New PointF(x, y + side)})
  End Function

  Private Shared Function Area(p As PolygonF) As Double
    Return New ZaltaLor.Common.PathF(p.Points).Area
  End Function

  ' A straight line fitted to points on y = 2x + 1, and the root of x^2 - 2 by bisection.
  <Fact>
  Public Sub FitsLineAndFindsRoot()
    Dim data As Point2() = {New Point2(0, 1), New Point2(1, 3), New Point2(2, 5), New Point2(3, 7)}
    Dim fit As New BestFit(AddressOf FittableFunctions.LinearFunc, AddressOf FittableFunctions.LinearPartialDerivativeFunc, data, {0.0, 0.0})
    Dim c As List(Of Double) = fit.Fit()
    Assert.Equal(2.0, c(0), 4)
    Assert.Equal(1.0, c(1), 4)
    Assert.True(fit.ComputeMeanSquareError() < 0.000001)
    Assert.Equal(System.Math.Sqrt(2), RootFinder.bisectionMethod(Function(x) x * x - 2, 0, 2), 6)
  End Sub

  ' A vertical triangle piercing a flat one meets it along (1,1,0)-(1,2,0); cutting the mesh
  ' along that line leaves no crossing.
  <Fact>
  Public Sub FindsAndRemovesSelfIntersection()
    Dim points As New List(Of Point3) From {New Point3(0, 0, 0), New Point3(4, 0, 0), New Point3(0, 4, 0),
                                            New Point3(1, 1, -1), New Point3(1, 1, 1), New Point3(1, 3, -1)}
    Dim m As New Mesh(points, {New TrianglePointIndexSet(0, 1, 2), New TrianglePointIndexSet(3, 4, 5)})
    Dim paths As List(Of PiecewiseLinearPath3) = m.findSelfIntersections()
    Assert.Equal(1, paths.Count)
    Dim ends As Point3() = paths(0).points.OrderBy(Function(p) p.y).ToArray()
    Assert.True(ends(0) = New Point3(1, 1, 0), ends(0).ToString())
    Assert.True(ends(1) = New Point3(1, 2, 0), ends(1).ToString())

    Dim cut As Mesh = m.withoutSelfIntersections()
    Assert.True(cut.triangleIndices.Count > 2)
    Assert.Empty(cut.findSelfIntersections())
  End Sub

  ' The sample mesh holds piercing, partly overlapping, edge-on and vertex-on triangle pairs; once
  ' cut, none of them crosses any more.
  <Fact>
  Public Sub CutsEveryCrossingOfTheSampleMesh()
    Dim sample As Mesh = Mesh.testMesh()
    Assert.NotEmpty(sample.findSelfIntersections())
    Dim cut As Mesh = sample.withoutSelfIntersections()
    Assert.True(cut.triangleIndices.Length > sample.triangleIndices.Length)
    Assert.Empty(cut.findSelfIntersections())
  End Sub

  ' A box over the middle 2x2x2 cells of a 4x4x4 grid fills exactly those cells, and the
  ' mesh around them has 6 faces of 4 quads.
  <Fact>
  Public Sub VoxelisesCubeAndMeshesIt()
    Dim grid As BooleanGrid = BooleanGrid.CreateGrid(New Point3(-1, -1, -1), Vector3.East, Vector3.North, Vector3.Up, 4, 4, 4, Box(0.2, 1.8, 0.2, 1.8, 0.1, 1.9))
    Assert.Equal(8L, grid.SolidCount)
    Assert.False(grid.PotentialErrors)
    Dim surface As Mesh = grid.MeshAroundSolid(CancellationToken.None)
    Assert.Equal(48, surface.triangleIndices.Count)
    Assert.Equal(0.0, surface.XMin, 9)
    Assert.Equal(2.0, surface.ZMax, 9)
  End Sub

  ' A 10^3 block of 0.1 m cells in the far corner of a 20^3 grid. Every face of both
  ' meshes faces away from the solid, so they enclose the block's 1 m3 and, inside out, the
  ' empty cells' 7 m3.
  <Fact>
  Public Sub GridMeshBoundaryFacesWindLikeInnerOnes()
    Dim grid As BooleanGrid = BooleanGrid.CreateGrid(New Point3(-1, -1, -1), 0.1 * Vector3.East, 0.1 * Vector3.North, 0.1 * Vector3.Up, 20, 20, 20, Box(0.01, 0.99, 0.03, 0.99, 0.01, 0.99))
    Dim volume = Function(m As Mesh) m.triangleIndices.Sum(Function(t)
                                                             Dim a = m.points(t.P1), b = m.points(t.P2), c = m.points(t.P3)
                                                             Return a.x * (b.y * c.z - b.z * c.y) + a.y * (b.z * c.x - b.x * c.z) + a.z * (b.x * c.y - b.y * c.x)
                                                           End Function) / 6
    Assert.Equal(1.0, volume(grid.MeshAroundSolid(CancellationToken.None)), 6)
    Assert.Equal(-7.0, volume(grid.MeshAroundEmpty(CancellationToken.None)), 6)
  End Sub

  ' Marching over distances from the centre of an 11^3 lattice gives a closed sphere whose
  ' vertices lie on the isolevel radius, up to the chord of a cell.
  <Fact>
  Public Sub MeshesIsosurfaceOfDistanceField()
    Dim values(1330) As Single
    For i As Integer = 0 To 1330
      values(i) = CSng(System.Math.Sqrt((i Mod 11 - 5) ^ 2 + ((i \ 11) Mod 11 - 5) ^ 2 + (i \ 121 - 5) ^ 2))
    Next
    Dim sphere As Mesh = New Mesher(New Point3(0, 0, 0), Vector3.East, Vector3.North, Vector3.Up, 11, 11, 11, values).Mesh(3.5F, CancellationToken.None)
    Assert.NotEmpty(sphere.triangleIndices)
    Assert.Empty(sphere.withDuplicatePointsRemoved().getBoundaries())
    Assert.All(sphere.points, Sub(p) Assert.InRange(Point3.distanceBetween(p, New Point3(5, 5, 5)), 3.4, 3.5001))
  End Sub

  ' Two unit-offset 2x2 squares overlap in a 1x1 square; the point (0.5, 0.5) lies in the
  ' first only.
  <Fact>
  Public Sub IntersectsAndContainsPolygons()
    Dim a As PolygonF = Square(0, 0, 2), b As PolygonF = Square(1, 1, 2)
    Dim overlap As List(Of PolygonF) = a.Intersect(b)
    Assert.Single(overlap)
    Assert.Equal(1.0, Area(overlap(0)), 4)
    Assert.True(a.Contains(New PointF(0.5F, 0.5F)))
    Assert.False(b.Contains(New PointF(0.5F, 0.5F)))
  End Sub

  ' A point given in a plane's own axes goes to local (2, 5, 0) and back through the inverse
  ' matrix.
  <Fact>
  Public Sub MapsPointIntoPlaneAndBack()
    Dim plane As New CoordinatePlane3(New Point3(1, 2, 3), Vector3.East, Vector3.Up)
    Dim world As Point3 = plane.getPointAt(2, 5)
    Assert.True(world = New Point3(3, 2, 8), world.ToString())
    Dim local As Point3 = New Matrix4(plane.getXYTransform()) * world
    Assert.True(local = New Point3(2, 5, 0), local.ToString())
    Assert.True(Matrix4.Inverse(New Matrix4(plane.getXYTransform())) * local = world)
  End Sub

  ' A frame turned a quarter round Up about (1,0,0) maps (3,2,0) to (2,-2,0), and the
  ' frame overload of LocalCoordinates maps it back.
  <Fact>
  Public Sub FrameMapsAboutItsBasisAndReference()
    Dim f As New Frame(New BasisVectors(Vector3.North, Vector3.West, Vector3.Up), New Point3(1, 0, 0))
    Assert.True(f.ToCoordinateSystem(New Point3(3, 2, 0)) = New Point3(2, -2, 0))
    Assert.True(ZaltaLor.Rendering.LocalCoordinates.To_World(f, New Point3(2, -2, 0)) = New Point3(3, 2, 0))
  End Sub

  ' A polyline keeps its points through the binary and JSON clones, and the section from 2 to 10
  ' starts inside its first segment and ends inside its second.
  <Fact>
  Public Sub ClonesAndCutsPolyline()
    Dim line As New Polyline(New List(Of Point3) From {New Point3(0, 0, 0), New Point3(3, 4, 0), New Point3(3, 4, 12)})
    Assert.Equal(line.Points, PolylineFactory.BinaryStreamClone(line).Points)
    Assert.Equal(line.Points, PolylineFactory.JSONClone(line).Points)
    Dim section As Polyline = PolylineFactory.CreateSection(line, 2, 10)
    Assert.Equal({New Point3(1.2, 1.6, 0), New Point3(3, 4, 0), New Point3(3, 4, 5)}, section.Points.ToArray())
  End Sub

  ' Point3 arithmetic and equality: = allows 1e-11 per axis while Equals is exact; a Nothing
  ' operand of - gives the other point's coordinates as they are.
  <Fact>
  Public Sub PointDifferenceAndEqualityRules()
    Dim p As New Point3(1, 2, 3), q As New Point3(1, 2, 3 + 0.000000000001)
    Assert.True(p = q)
    Assert.False(p.Equals(q))
    Assert.True(CType(Nothing, Point3) = Nothing)
    Dim d As Vector3 = p - CType(Nothing, Point3)
    Assert.True(d = New Vector3(1, 2, 3))
    Assert.True(p + (q - p) = q)
  End Sub

  ' Bisection: a bracket whose ends share a sign has no root (NaN); ends within the tolerance
  ' give x0 only when f(x0) is near zero. A fixed coefficient stays as given while the rest fit.
  <Fact>
  Public Sub RootAndFitBranches()
    Assert.True(Double.IsNaN(RootFinder.bisectionMethod(Function(x) x * x + 1, -1, 1)))
    Assert.Equal(2.0, RootFinder.bisectionMethod(Function(x) x - 2, 2, 2.000000001))
    Assert.True(Double.IsNaN(RootFinder.bisectionMethod(Function(x) x - 3, 2, 2.000000001)))
    Dim data As Point2() = {New Point2(0, 1), New Point2(1, 3), New Point2(2, 5)}
    Dim fit As New BestFit(AddressOf FittableFunctions.LinearFunc, data, {3.0, 0.0})
    fit.FixParameters({0})
    Dim c As List(Of Double) = fit.Fit()
    Assert.Equal(3.0, c(0))
    Assert.Equal(0.0, c(1), 4)
  End Sub

  ' Boundary points count as inside only when asked; a hole excludes its inside and narrows when
  ' its polygon grows; the difference and union of two overlapping squares, and the round offset
  ' of a square, have the expected areas; a line through a square keeps only its part inside.
  <Fact>
  Public Sub PolygonBooleanRules()
    Dim a As PolygonF = Square(0, 0, 2), b As PolygonF = Square(1, 1, 2)
    Assert.True(a.Contains(New PointF(2, 1), True))
    Assert.False(a.Contains(New PointF(2, 1), False))
    Dim holed As New ComplexPolygonF(Square(0, 0, 4), New List(Of PolygonF) From {Square(1, 1, 2)})
    Assert.False(holed.Contains(New PointF(2, 2)))
    Assert.True(holed.Contains(New PointF(0.5F, 0.5F)))
    Dim thicker As List(Of ComplexPolygonF) = holed.Offset(0.25)
    Assert.Single(thicker)
    Assert.Equal(2.25, Area(thicker(0).PolygonHoles.Single()), 4)
    Dim rest As List(Of ComplexPolygonF) = a.Difference(b)
    Assert.Single(rest)
    Assert.Equal(3.0, Area(rest(0).OutsidePolygon), 4)
    Dim union As List(Of ComplexPolygonF) = New List(Of ComplexPolygonF) From {New ComplexPolygonF(a, New List(Of PolygonF)), New ComplexPolygonF(b, New List(Of PolygonF))}.UnionPolygon()
    Assert.Single(union)
    Assert.Equal(7.0, Area(union(0).OutsidePolygon), 4)
    Dim inside As List(Of LineSegmentF) = a.Intersect(New LineSegmentF(New PointF(-1, 1), New PointF(3, 1)))
    Assert.Single(inside)
    Assert.Equal(2.0, System.Math.Abs(inside(0).P2.X - inside(0).P1.X), 4)
    Dim grown As List(Of PolygonF) = a.Offset(1)
    Assert.Single(grown)
    Assert.Equal(4 + 8 + System.Math.PI, Area(grown(0)), 2)
  End Sub

  ' Grid booleans: all-solid and all-empty operands short-cut, the complement holds the other
  ' cells (also for rows of exactly one byte), and grids that do not match throw.
  <Fact>
  Public Sub GridBooleanRules()
    Dim o As New Point3(-1, -1, -1)
    Dim cells As BooleanGrid = BooleanGrid.CreateGrid(o, Vector3.East, Vector3.North, Vector3.Up, 4, 4, 4, Box(0.2, 1.8, 0.2, 1.8, 0.1, 1.9))
    Dim solid As New BooleanGrid(o, Vector3.East, Vector3.North, Vector3.Up, 4, 4, 4, True)
    Assert.Same(cells, cells.Intersection(solid))
    Assert.Equal(56L, cells.Compliment().SolidCount)
    Assert.Equal(56L, solid.Minus(cells).SolidCount)
    Assert.Equal(64L, cells.Union(cells.Compliment()).SolidCount)
    Assert.True(cells.Intersection(cells.Compliment()).IsEmpty())
    Dim wide As BooleanGrid = BooleanGrid.CreateGrid(o, Vector3.East, Vector3.North, Vector3.Up, 8, 4, 4, Box(0.2, 1.8, 0.2, 1.8, 0.1, 1.9))
    Assert.Equal(8L, wide.SolidCount)
    Assert.Equal(120L, wide.Compliment().SolidCount)
    Dim other As New BooleanGrid(o, Vector3.East, Vector3.North, Vector3.Up, 4, 4, 5, True)
    Assert.Throws(Of Exception)(Function() cells.Union(other))
    Assert.Equal(Enumerable.Repeat(CByte(255), 16), solid.getData())
    Assert.Equal(64L, solid.Transform(New Double(,) {{1, 0, 0, 2}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}}).SolidCount)
  End Sub

  ' An open strip of two triangles has one boundary loop of four points; closing fans a cap over
  ' it, which leaves no boundary once welded; two triangles apart are two surfaces; welding merges equal points; a box sliced through its middle
  ' gives one segment per side triangle; at its floor only the edges lying on it count, and none
  ' when touching counts as above.
  <Fact>
  Public Sub MeshBoundaryAndSliceRules()
    Dim strip As New Mesh(New List(Of Point3) From {New Point3(0, 0, 0), New Point3(1, 0, 0), New Point3(1, 1, 0), New Point3(0, 1, 0)},
                          {New TrianglePointIndexSet(0, 1, 2), New TrianglePointIndexSet(0, 2, 3)})
    Assert.Single(strip.getBoundaries())
    Assert.Equal(4, strip.getBoundaries()(0).Count)
    strip.closeBoundaries()
    Assert.Equal(6, strip.triangleIndices.Length)
    Assert.Empty(strip.withDuplicatePointsRemoved().getBoundaries())
    Dim apart As New Mesh(New List(Of Point3) From {New Point3(0, 0, 0), New Point3(1, 0, 0), New Point3(0, 1, 0), New Point3(0, 0, 0), New Point3(1, 0, 0), New Point3(0, 0, 1)},
                          {New TrianglePointIndexSet(0, 1, 2), New TrianglePointIndexSet(3, 4, 5)})
    Assert.Equal(2, apart.surfaces().Length)
    Dim welded As Mesh = apart.withDuplicatePointsRemoved()
    Assert.Equal(4, welded.points.Length)
    Assert.Single(welded.surfaces())
    Assert.Equal(8, Box(0, 2, 0, 2, 0, 2).getSegments(New Plane3(New Point3(0, 0, 1), Vector3.Up)).Count)
    Dim floor As New Plane3(New Point3(0, 0, 0), Vector3.Up)
    Assert.Equal(4, Box(0, 2, 0, 2, 0, 2).getSegments(floor).Count)
    Assert.Empty(Box(0, 2, 0, 2, 0, 2).intersect(floor, True))
  End Sub

  ' Two circles whose chord passes beyond the small one's centre overlap by the exact
  ' lens area; a circle inside another overlaps by its own area, and concentric circles by the
  ' ratio of their areas.
  <Fact>
  Public Sub CircleOverlapCoversDeepAndContainedCircles()
    Assert.Equal(2.9255026, CircleOverlap.AreaOverlap(1, 2, 1.2), 6)
    Assert.Equal(System.Math.PI, CircleOverlap.AreaOverlap(1, 3, 1), 9)
    Assert.Equal(0.25, CircleOverlap.CalculateOverlapRatio(1, 2, 0), 9)
  End Sub

  ' (0,5) lies 11/sqrt(5) from the line through (1,0) and (3,1), and (5,2) lies 4 from
  ' the vertical line x = 1.
  <Fact>
  Public Sub PointLineDistanceUsesTheLinesSlope()
    Assert.Equal(11 / System.Math.Sqrt(5), New PointF(0, 5).DistanceBetween(New LineF(New PointF(1, 0), New PointF(3, 1))), 5)
    Assert.Equal(4.0, New PointF(5, 2).DistanceBetween(New LineF(New PointF(1, 0), New PointF(1, 3))), 5)
  End Sub

  ' A 2x2 island inside the 6x6 hole of a 10x10 square survives the union as a
  ' polygon of its own.
  <Fact>
  Public Sub UnionKeepsIslandInsideHole()
    Dim holed As New ComplexPolygonF(Square(0, 0, 10), New List(Of PolygonF) From {Square(2, 2, 6)})
    Dim union As List(Of ComplexPolygonF) = New List(Of ComplexPolygonF) From {holed, New ComplexPolygonF(Square(4, 4, 2), New List(Of PolygonF))}.UnionPolygon()
    Assert.Equal(2, union.Count)
    Assert.Equal(4.0, union.Select(Function(c) Area(c.OutsidePolygon)).Min(), 4)
  End Sub

  ' A unit square cut from a plane whose second segment starts 1e-6 off the first's
  ' end still closes into one polygon.
  <Fact>
  Public Sub CutSegmentsChainWithinTolerance()
    Dim segments As New List(Of LineSegment) From {New LineSegment(New Point3(0, 0, 0), New Point3(1, 0, 0)), New LineSegment(New Point3(1.000001, 0, 0), New Point3(1, 1, 0)),
                                                   New LineSegment(New Point3(1, 1, 0), New Point3(0, 1, 0)), New LineSegment(New Point3(0, 1, 0), New Point3(0, 0, 0))}
    Assert.Single(Plane3Extensions.CalculatePolygons(New Plane3(New Point3(0, 0, 0), Vector3.Up), segments))
  End Sub

  ' Polylines crossing at the origin meet there, and parallel ones add no point.
  <Fact>
  Public Sub ContinuousIntersectionKeepsOriginAndDropsParallels()
    Dim a As New PolylineF(New List(Of PointF) From {New PointF(-1, -1), New PointF(1, 1)}, Nothing)
    Dim b As New PolylineF(New List(Of PointF) From {New PointF(-1, 1), New PointF(1, -1)}, Nothing)
    Dim c As New PolylineF(New List(Of PointF) From {New PointF(0, 1), New PointF(2, 3)}, Nothing)
    Assert.Equal({New PointF(0, 0)}, Intersections.GetPolylineFContinuousIntersection(a, b).ToArray())
    Assert.Empty(Intersections.GetPolylineFContinuousIntersection(a, c))
  End Sub

  ' A segment of zero length at (1,1) lies 5 from (4,5).
  <Fact>
  Public Sub DegenerateSegmentMeasuresToItsPoint()
    Assert.Equal(5.0F, New LineSegmentF(New PointF(1, 1), New PointF(1, 1)).distanceTo(New PointF(4, 5)), 5)
  End Sub

  ' A path's colour survives its save object.
  <Fact>
  Public Sub PathKeepsColourThroughSaveObject()
    Dim path As New PiecewiseLinearPath3(New Point3() {New Point3(0, 0, 0), New Point3(1, 0, 0)}) With {.ImportedColor = Color.Red}
    Assert.Equal(Color.Red, PiecewiseLinearPath3.LoadFromSaveObject(path.GetDataSaveObject()).ImportedColor)
  End Sub

  ' The perimeter centre of a closed 4x2 rectangle is its middle (2,1).
  <Fact>
  Public Sub LoopCenterOfRectangleIsItsMiddle()
    Dim loop4 As New Polyline(New List(Of Point3) From {New Point3(0, 0, 0), New Point3(4, 0, 0), New Point3(4, 2, 0), New Point3(0, 2, 0), New Point3(0, 0, 0)})
    Assert.True(loop4.CalculateLoopCenter() = New Vector3(2, 1, 0), loop4.CalculateLoopCenter().ToString())
  End Sub

  ' A lattice lying wholly on the isolevel gives no NaN vertex.
  <Fact>
  Public Sub MesherPlacesVerticesOnFlatLattice()
    Dim flat As Mesh = New Mesher(New Point3(0, 0, 0), Vector3.East, Vector3.North, Vector3.Up, 2, 2, 2, New Single(7) {}).Mesh(0.0F, CancellationToken.None)
    Assert.NotEmpty(flat.points)
    Assert.All(flat.points, Sub(p) Assert.False(Double.IsNaN(p.x + p.y + p.z)))
  End Sub

  ' A vector with a NaN component equals no vector.
  <Fact>
  Public Sub NaNVectorEqualsNoVector()
    Dim bad As New Vector3(Double.NaN, 0, 0)
    Assert.False(bad = Vector3.East)
    Assert.True(bad <> Vector3.East)
  End Sub

  ' The default basis is the world axes, which are orthonormal.
  <Fact>
  Public Sub DefaultBasisIsOrthonormal()
    Assert.True(New BasisVectors().isOrthonormal())
  End Sub

  ' A polyline keeps its own copy of the points, and equals another with the same
  ' points also through Object.Equals.
  <Fact>
  Public Sub PolylineCopiesPointsAndComparesByValue()
    Dim points As New List(Of Point3) From {New Point3(0, 0, 0), New Point3(3, 4, 0)}
    Dim line As New Polyline(points)
    points.Add(New Point3(3, 4, 12))
    Assert.Equal(2, line.Points.Count)
    Assert.True(Object.Equals(line, New Polyline(line.Points.ToList())))
  End Sub

  ' A Nothing point counts as the origin, so Nothing - p is -p.
  <Fact>
  Public Sub NothingMinusPointIsItsNegation()
    Assert.True(CType(Nothing, Point2) - New Point2(1, 2) = New Vector2(-1, -2))
    Assert.True(CType(Nothing, Point3) - New Point3(1, 2, 3) = New Vector3(-1, -2, -3))
  End Sub

  ' A circle outline has exactly the points asked for.
  <Fact>
  Public Sub CircleOutlineHasRequestedPointCount()
    Assert.Equal(100, PointFExtensions.GetCircleOutline(New PointF(0, 0), 1).Points.Count)
  End Sub

End Class
