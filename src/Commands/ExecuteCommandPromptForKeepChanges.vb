' Runs an undoable command with message-box error reporting and an optional prompt that lets the
' user keep or undo the change. The whole sequence runs only while
' My.Application.UserInteractionEnabled is true; otherwise the command is not executed at all.
Imports System.Windows.Forms
Imports System.Collections.Generic

Namespace Commands
    Public Module ExecuteCommandPromptForKeepChanges
        <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")> Public Sub Execute(ByVal command As IUndoableCommand, ByVal parent As System.Windows.Forms.Control, ByVal showPromptToKeepChange As Boolean, ByVal errorCodeMessage As IErrorCodeMessageFormatter, Optional ByVal ignoredErrorCodes As List(Of Integer) = Nothing)
            If My.Application.UserInteractionEnabled Then
                ' A missing command or formatter is reported to the user, and nothing is executed.
                If command Is Nothing Then
                    MessageBox.Show(parent, "No command returned.", "Error creating command", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                If errorCodeMessage Is Nothing Then
                    MessageBox.Show(parent, "No error code message formatter available.", "Error creating command", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                Try
                    command.Execute()
                Catch ex As Exception
                    ' A failing command whose error code, converted to Int32, is in
                    ' ignoredErrorCodes returns quietly. Any other failure shows the formatter's
                    ' text for that code, captioned with the command name, and skips the
                    ' keep-change prompt.
                    If ignoredErrorCodes IsNot Nothing Then
                        If ignoredErrorCodes.Contains(Convert.ToInt32(CObj(command.GetErrorCode()))) Then
                            'Silently Ignore this error
                            Return
                        End If
                    End If
                    MessageBox.Show(parent, errorCodeMessage.GetErrorString(command.GetErrorCode()), command.CommandName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try

                If showPromptToKeepChange Then
                    Dim message As String = My.Resources.str_Keep_change1
                    Dim answer As DialogResult = MessageBox.Show(parent, message, command.CommandName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
                    ' No and Cancel both undo the command, and closing the dialog counts as
                    ' Cancel; only Yes keeps the change.
                    If answer <> DialogResult.Yes Then
                        Try
                            command.Undo()
                        Catch ex As Exception
                            MessageBox.Show(parent, ex.Message, String.Format("Error undoing {0} {1}", My.Resources.str_Keep_change0, command.CommandName), MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return
                        End Try
                    End If
                End If
            End If
        End Sub
    End Module
End Namespace
