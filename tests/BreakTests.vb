Imports System.IO
Imports ZaltaLor.Common.Distributions

<Collection("Licensed")>
Public Class BreakTests

  Private Shared Function Doubles(ParamArray values As Double()) As MemoryStream
    Dim ms As New MemoryStream
    Dim bw As New BinaryWriter(ms)
    For Each v In values
      bw.Write(v)
    Next
    ms.Position = 0
    Return ms
  End Function

  ' J21: distributions loaded from the stream layout their writeToStream writes.
  <Fact>
  Public Sub WeibullCurvesLoadFromStreamAndEvaluate()
    Dim w As New Weibull(Doubles(100, 2))
    Assert.Equal(0.5, w.evaluateCumulative(100), 12)
    Assert.Equal(0.9375, w.evaluateCumulative(200), 12)
    Dim dw As New DoubleWeibull(Doubles(100, 2, 100, 1, 0.6, 0.4))
    Assert.Equal(0.5, dw.evaluateCumulative(100), 12)
    Dim ms As New MemoryStream
    dw.writeToStream(ms, iRing.Aegis.Base.Version.Final)
    ms.Position = 0
    Assert.Equal(dw.evaluateCumulative(37), New DoubleWeibull(ms).evaluateCumulative(37), 12)
  End Sub

  <Fact>
  Public Sub ArbitraryDistributionBinsClampAndReject()
    ' 4 bins over 0.4 m, divisor 10, scale 1: cumulative 0.1, 0.3, 0.6, 1.0
    Dim ms As New MemoryStream
    Dim bw As New BinaryWriter(ms)
    bw.Write(4) : bw.Write(0.4) : bw.Write(10) : bw.Write(1.0)
    For Each h In {1.0, 2.0, 3.0, 4.0}
      bw.Write(h)
    Next
    ms.Position = 0
    Dim a As New ArbitraryDistribution(ms)
    Assert.Equal(0.3, a.evaluateCumulative(150), 12)
    Assert.Equal(1.0, a.evaluateCumulative(5000), 12)
    Assert.Equal(0.0, a.evaluateCumulative(-1), 12)
    Assert.Equal(1.0, a.evaluateCumulative(Double.PositiveInfinity))
    Assert.Equal(0.3, a.evaluateHistogram(250), 12)
    Assert.Equal(0.0, a.evaluateHistogram(401), 12)
    ms = New MemoryStream
    bw = New BinaryWriter(ms)
    bw.Write(1) : bw.Write(0.4) : bw.Write(1) : bw.Write(2.0) : bw.Write(1.0)
    ms.Position = 0
    Assert.ThrowsAny(Of Exception)(Function() New ArbitraryDistribution(ms).evaluateCumulative(100))
  End Sub

  Private Shared Function Csv(text As String) As MemoryStream
    Return New MemoryStream(System.Text.Encoding.UTF8.GetBytes(text))
  End Function

  ' J21: measured sieve curves read from CSV; percent passing interpolates between sieves.
  <Fact>
  Public Sub SieveCurvesFromCsvInterpolateAndRoundTrip()
    Dim curves = WipFragDataCurves.FromCSVStream(Csv("year,month,day,HH,Mi,SS,x50,c10inP,c50inP,c90inP" & vbLf &
                                                     "2024,5,6,15,8,9,0.4,20,40,80" & vbLf))
    Dim c = curves.Single()
    Assert.Equal(New DateTime(2024, 5, 6, 15, 8, 9), c.RecordedDate)
    Assert.Equal(0.05, c.evaluateCumulative(10), 12)
    Assert.Equal(0.3, c.evaluateCumulative(30), 12)
    Assert.Equal(1.0, c.evaluateCumulative(100), 12)
    Assert.Equal(0.0, c.evaluateCumulative(0), 12)
    Assert.Throws(Of ArgumentOutOfRangeException)(Function() c.evaluateCumulative(-1))
    Dim copy = curves.Clone().Single()
    Assert.Equal(c, copy)
    Assert.Equal(0.3, copy.evaluateCumulative(30), 12)
  End Sub

  <Fact>
  Public Sub CsvLineShortOfTheHeaderIsRejected()
    Assert.Empty(WipFragDataCurves.FromCSVStream(Csv("")))
    Assert.Throws(Of IndexOutOfRangeException)(Function() WipFragDataCurves.FromCSVStream(Csv("year,month,x50" & vbLf & "2024,5" & vbLf)))
  End Sub

End Class
