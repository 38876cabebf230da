Imports System.IO
Imports System.Text

Namespace Common.Email
''' <summary>
''' This class was designed to assist us in sending emails to the helpdesk.  It uses a
''' slightly risky method to send email - we are using Outlook to generate an email message.
''' However, we have found that the underlying 'MAPI' system allows us to circumvent the
''' more modern security and port settings.  This is the purpose of this class.
''' </summary>
Public NotInheritable Class EmailHelper

    ''' <summary>
    ''' Private so no instance can be made; only the Shared overloads are used.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Generates an email using the available email client (if present).
    ''' </summary>
    ''' <param name="emailAddress">Email address of the user.</param>
    ''' <param name="subject">Subject line</param>
    ''' <param name="textBody">Text body</param>
    ''' <param name="attachmentPath">Path to an attachment.</param>
    Public Shared Sub GenerateEmail(ByVal emailAddress As String, ByVal subject As String, _
                                    ByVal textBody As String, ByVal attachmentPath As String)

        ' A null or empty path gives an empty list, so the list overload adds no attachments and
        ' no trouble note.
        Dim attachments As List(Of String)

        attachments = Nothing

        attachments = New List(Of String)()

        If (Not String.IsNullOrEmpty(attachmentPath)) Then
            attachments.Add(attachmentPath)
        End If

        EmailHelper.GenerateEmail(emailAddress, subject, textBody, attachments)
    End Sub

    ''' <summary>
    ''' Generates an email using the available email client (if present).
    ''' </summary>
    ''' <param name="emailAddress">Email address of the user.</param>
    ''' <param name="subject">Subject line</param>
    ''' <param name="textBody">Text body</param>
    ''' <param name="files_to_attach">List of files to be attached.</param>
    Public Shared Sub GenerateEmail(ByVal emailAddress As String, ByVal subject As String, _
                                    ByVal textBody As String, ByVal files_to_attach As List(Of String))
#If NO_EMAIL Then
        'This is a debugging tactic - we don't want to sent emails
        Exit Sub
#End If

        ' Outlook objects are typed As Object and used through late binding, so this file only
        ' compiles with Option Strict Off.
        Try
            Dim OutlookOBJ As Object
            Dim NameSpaceOBJ As Object

            Dim MailItemOBJ As Object
            Dim longFiles As StringBuilder
            Dim fi As FileInfo
            OutlookOBJ = CreateObject("Outlook.Application")

            ' Create a namespace object reference 
            NameSpaceOBJ = OutlookOBJ.GetNamespace("MAPI")
            ' Logon runs before CreateItem so the MAPI session is open when the item is created.
            NameSpaceOBJ.Logon()

            ' Create a new mail item 
            MailItemOBJ = OutlookOBJ.CreateItem(0)

            ' Set the recipient of the mail item 
            MailItemOBJ.To = emailAddress


            ' Specify the subject line of the message 
            MailItemOBJ.Subject = subject


            MailItemOBJ.Body = textBody

            ' Both a Nothing list and an empty list send the plain body unchanged.
            If (files_to_attach IsNot Nothing) Then
                If (files_to_attach.Count > 0) Then
                    'We have two cases - either an attachment can be done directly, or
                    'we have to worry about the file being so large that it will not send.

                    longFiles = New StringBuilder()

                    For Each filePath As String In files_to_attach
                        ' Paths that do not exist are skipped without a note in the body.
                        If IO.File.Exists(filePath) Then
                            fi = New FileInfo(filePath)

                            ' 20971520 = 20 * 1024 * 1024, so files of exactly 20 MiB or more are
                            ' listed in the body rather than attached.
                            If (fi.Length < 20971520) Then
                                'Not greater than 20 MB? then attach the file
                                MailItemOBJ.Attachments.Add(filePath)
                            Else : longFiles.AppendFormat("Couldn't send file '{0}', as it was {1} bytes or larger.", filePath, _
                                                          fi.Length).AppendLine()
                            End If
                        End If
                    Next

                    ' The body is only rewritten if a file was too large. Result: textBody, a
                    ' blank line, "Troubles with report:", then one line per skipped file.
                    If (longFiles.Length > 0) Then
                        'We must notify the user that there was trouble with the file full of reports.
                        MailItemOBJ.Body = String.Format("{0}{1}{2}Troubles with report:{3}{4}", textBody, _
                                                         Environment.NewLine, Environment.NewLine, Environment.NewLine, longFiles.ToString())
                    End If

                End If
            End If

            ' Send the mail item 
            MailItemOBJ.Send()
            OutlookOBJ = Nothing
            NameSpaceOBJ = Nothing
        Catch ex As System.Runtime.InteropServices.COMException
            Throw New EmailHelperException("Outlook is either not present on this computer, or blocked by security settings.")
        Catch ex As Exception
            Throw New EmailHelperException("Unable to generate an email.  Please try again later.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Generates an email using the available email client (if present).
    ''' </summary>
    ''' <param name="toAddress">Email address of the recipient.</param>
    ''' <param name="subject">Subject line</param>
    ''' <param name="textBody">Text body</param>
    Public Shared Sub GenerateEmail(ByVal toAddress As String, ByVal subject As String, ByVal textBody As String)
#If Not NO_EMAIL Then
        ' With NO_EMAIL defined, this whole body is compiled out and the call does nothing.
        Try
            Dim OutlookOBJ As Object
            Dim NameSpaceOBJ As Object
            Dim MailItemOBJ As Object

            OutlookOBJ = CreateObject("Outlook.Application")

            ' Create a namespace object reference 
            NameSpaceOBJ = OutlookOBJ.GetNamespace("MAPI")
            NameSpaceOBJ.Logon()

            ' Create a new mail item 
            MailItemOBJ = OutlookOBJ.CreateItem(0)

            ' Set the recipient of the mail item 
            MailItemOBJ.To = toAddress

            ' Specify the subject line of the message 
            MailItemOBJ.Subject = subject

            MailItemOBJ.Body = textBody

            ' Send the mail item 
            MailItemOBJ.Send()
            OutlookOBJ = Nothing
            NameSpaceOBJ = Nothing
        Catch ex As System.Runtime.InteropServices.COMException
            Throw New EmailHelperException("Outlook is either not present on this computer, or blocked by security settings.")
        Catch ex As Exception
            Throw New EmailHelperException("Unable to generate an email.  Please try again later.", ex)
        End Try
#End If
    End Sub
End Class
End Namespace
