Imports System.Threading
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.RingGeneration

<Collection("Licensed")>
Public Class RingTests

  ' Timing saved for the extended release leaves out the start delay, which came later; older
  ' releases cannot be written at all.
  <Fact>
  Public Sub SavesTimingByRelease()
    Dim timing As New TimingParameters With {.InterholeDelay = 0.005, .InterrowDelay = 0.025, .StartDelay = 0.01, .TimeAtBeginningOfPreviousRing = True}
    Dim stream As New System.IO.MemoryStream()
    timing.writeToStream(stream, iRing.Aegis.Base.Version.AtiSiriusExtend)
    stream.Seek(0, System.IO.SeekOrigin.Begin)
    Dim loaded As New TimingParameters(stream)
    Assert.Equal(Tuple.Create(0.005, 0.025, 0.0, True), Tuple.Create(loaded.InterholeDelay, loaded.InterrowDelay, loaded.StartDelay, loaded.TimeAtBeginningOfPreviousRing))
    Assert.Equal(stream.Length, stream.Position)
    Assert.Throws(Of iRing.Utilities.Serialization.Binary.VersionToWriteNotSupportedException)(Sub() timing.writeToStream(New System.IO.MemoryStream(), iRing.Aegis.Base.Version.ReleaseNumber3))
  End Sub

  ' A pivot region 5 wide: dragging its left edge 9 m right stops where the region keeps the rig's
  ' 2 m width; its copy through the stream keeps every limit.
  <Fact>
  Public Sub MovesPivotRegionWithinMinimumWidth()
    Dim mast As New List(Of System.Drawing.PointF) From {New System.Drawing.PointF(-0.2F, 1), New System.Drawing.PointF(-0.2F, -2), New System.Drawing.PointF(0.2F, -2), New System.Drawing.PointF(0.2F, 1)}
    Dim region As New PivotingRegion2(New DrillRigPlacementBoundary(New Point3(0, 0, 1.5), 0, 2.5, 2.5, 1.5, 1.5), 0.5, 0.5, mast, 2, 3)
    Dim ends As Tuple(Of Point3, Point3) = region.FindExtremePoints(Vector3.Up)
    Assert.Equal(-2.0, ends.Item1.x, 9)
    Assert.Equal(2.0, ends.Item2.x, 9)
    Dim moved As PivotingRegion2 = region.MoveControlPoint(0, New Vector3(9, 0, 0))
    ends = moved.FindExtremePoints(Vector3.Up)
    Assert.Equal(1.0, ends.Item1.x, 9)
    Assert.Equal(2.0, ends.Item2.x, 9)
    Assert.True(moved.Clone().EqualValue(moved))
    Assert.False(moved.Clone().EqualValue(region))
  End Sub
End Class
