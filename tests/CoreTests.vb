Imports System.IO
Imports ZaltaLor.Common.Clone
Imports ZaltaLor.Common.Email
Imports ZaltaLor.Serialization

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

End Class
