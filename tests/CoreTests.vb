Imports System.IO
Imports ZaltaLor.Common.Clone
Imports ZaltaLor.Common.Core.Calculations
Imports ZaltaLor.Common.Email
Imports ZaltaLor.Serialization

<Collection("Licensed")>
Public Class CoreTests

  ' J38: the helpdesk mail goes through Outlook (the stand-in records it) with the attachment.
  <Fact>
  Public Sub EmailToHelpdeskCarriesAttachment()
    Dim path = IO.Path.GetTempFileName()
    EmailHelper.GenerateEmail("help@example.com", "Report", "Body", path)
    Dim mail = Outlook.Application.SentItems.Last()
    Assert.Equal("help@example.com", mail.To)
    Assert.Equal("Body", mail.Body)
    Assert.Equal({path}, mail.Attachments.ToArray())
  End Sub

  ' Files of 20 MiB or more are not attached but listed under a trouble note; missing paths are skipped.
  <Fact>
  Public Sub EmailListsLargeFilesAndSkipsMissingOnes()
    Dim big = IO.Path.GetTempFileName()
    Using fs As New FileStream(big, FileMode.Open)
      fs.SetLength(20971520)
    End Using
    EmailHelper.GenerateEmail("a@b.c", "S", "Text", New List(Of String) From {big, big & ".none"})
    Dim mail = Outlook.Application.SentItems.Last()
    Assert.Empty(mail.Attachments)
    Assert.StartsWith("Text" & Environment.NewLine & Environment.NewLine & "Troubles with report:", mail.Body)
    Assert.Contains(big, mail.Body)
    File.Delete(big)
  End Sub

  ' J29: a deep clone is another object graph with the same values, also for types not marked serializable.
  <Fact>
  Public Sub DeepCloneCopiesTheWholeGraph()
    Dim source As New List(Of TypeSpecifier) From {New TypeSpecifier("ZaltaLor", "Rock")}
    Dim copy = DeepClone.Clone(source)
    Assert.NotSame(source(0), copy(0))
    Assert.Equal("ZaltaLor", copy(0).Assembly)
    Assert.Equal("Rock", copy(0).Name)
  End Sub

  ' VOD rule: 0 below the critical diameter, the critical velocity at it, the ideal velocity from
  ' the ideal diameter on, and the fitted curve clamped to those two in between.
  <Fact>
  Public Sub VodFollowsTheDiameterBands()
    Dim vod = Function(d As Double) ExplosiveCalculations.CalculateVOD(d, 50, 3000, 150, 5000, 1.2, 1, 1, 1, 2000, 5000, 1)
    Assert.Equal(0.0, vod(49))
    Assert.Equal(3000.0, vod(50))
    Assert.Equal(5000.0, vod(200))
    Assert.InRange(vod(100), 3000.0, 5000.0)
    Assert.Equal(0.0, ExplosiveCalculations.CalculateIdealVOD(Double.NaN, 5000, 1.2))
    Assert.Equal(2.0, ExplosiveCalculations.RelativeBulkStrengthCalculation(880, 1.7), 6)
  End Sub

End Class
