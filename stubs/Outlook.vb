' Stand-in for Microsoft Outlook (the host mail program that EmailHelper reaches through
' CreateObject("Outlook.Application") and MAPI). It sends nothing: each mail item given
' Send() is recorded in Application.SentItems.
Imports System.Runtime.InteropServices

Namespace Global.Outlook

    <ComVisible(True), ProgId("Outlook.Application")>
    Public Class Application

        Public Shared ReadOnly SentItems As New List(Of MailItem)

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return New [NameSpace]()
        End Function

        Public Function CreateItem(ByVal itemType As Integer) As MailItem
            Return New MailItem()
        End Function

    End Class

    Public Class [NameSpace]

        Public Sub Logon()
        End Sub

    End Class

    Public Class MailItem

        Public Property [To] As String
        Public Property Subject As String
        Public Property Body As String
        Public ReadOnly Property Attachments As New Attachments

        Public Sub Send()
            SyncLock Application.SentItems
                Application.SentItems.Add(Me)
            End SyncLock
        End Sub

    End Class

    Public Class Attachments
        Inherits List(Of String)
    End Class

End Namespace
