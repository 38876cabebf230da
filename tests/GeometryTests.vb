Imports System.Drawing
Imports System.Threading
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.NumericalMethods

<Collection("Licensed")>
Public Class GeometryTests

  Private Shared Function Box(a As Double, b As Double, low As Double, high As Double) As Mesh
    Dim points As New List(Of Point3) From {
      New Point3(a, a, low), New Point3(b, a, low), New Point3(b, b, low), New Point3(a, b, low),
      New Point3(a, a, high), New Point3(b, a, high), New Point3(b, b, high), New Point3(a, b, high)}
    Dim faces As Integer(,) = {{0, 2, 1}, {0, 3, 2}, {4, 5, 6}, {4, 6, 7}, {0, 1, 5}, {0, 5, 4},
                               {3, 7, 6}, {3, 6, 2}, {0, 4, 7}, {0, 7, 3}, {1, 2, 6}, {1, 6, 5}}
    Dim triangles As New List(Of TrianglePointIndexSet)
    For i As Integer = 0 To 11
      triangles.Add(New TrianglePointIndexSet(faces(i, 0), faces(i, 1), faces(i, 2)))
    Next
    Return New Mesh(points, triangles)
  End Function

  Private Shared Function Square(x As Single, y As Single, side As Single) As PolygonF
    Return New PolygonF(New List(Of PointF) From {New PointF(x, y), New PointF(x + side, y), New PointF(x + side, y + side), New PointF(x, y + side)})
  End Function

  Private Shared Function Area(p As PolygonF) As Double
    Dim sum As Double = 0
    For i As Integer = 0 To p.Points.Count - 1
      Dim a As PointF = p.Points(i), b As PointF = p.Points((i + 1) Mod p.Points.Count)
      sum += CDbl(a.X) * b.Y - CDbl(b.X) * a.Y
    Next
    Return System.Math.Abs(sum / 2)
  End Function

  ' J16: a straight line fitted to points on y = 2x + 1, and the root of x^2 - 2 by bisection.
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

  ' J22: a vertical triangle piercing a flat one meets it along (1,1,0)-(1,2,0); cutting the mesh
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

  ' J23: a box over the middle 2x2x2 cells of a 4x4x4 grid fills exactly those cells, and the
  ' mesh around them has 6 faces of 4 quads.
  <Fact>
  Public Sub VoxelisesCubeAndMeshesIt()
    Dim grid As BooleanGrid = BooleanGrid.CreateGrid(New Point3(-1, -1, -1), Vector3.East, Vector3.North, Vector3.Up, 4, 4, 4, Box(0.2, 1.8, 0.1, 1.9))
    Assert.Equal(8L, grid.SolidCount)
    Assert.False(grid.PotentialErrors)
    Dim surface As Mesh = grid.MeshAroundSolid(CancellationToken.None)
    Assert.Equal(48, surface.triangleIndices.Count)
    Assert.Equal(0.0, surface.XMin, 9)
    Assert.Equal(2.0, surface.ZMax, 9)
  End Sub

  ' J25: two unit-offset 2x2 squares overlap in a 1x1 square; the point (0.5, 0.5) lies in the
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

  ' J26: a point given in a plane's own axes goes to local (2, 5, 0) and back through the inverse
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

End Class
