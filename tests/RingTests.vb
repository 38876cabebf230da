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
End Class
