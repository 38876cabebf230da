' A TextBox with custom keyboard, paste and focus behavior. Escape reverts the last edit and
' selects all, and Enter validates the containing form. Other characters and pastes can be
' rejected by pluggable handler objects. Keyboard focus and the first click into the box both
' select all text, tracked by a flag that OnLeave clears.
Imports System.ComponentModel
Imports ZaltaLor.Common.Validations
Namespace Common.BindingComponents
<LicenseProvider(GetType(GeneralLicenseProvider))>
Partial Public Class StromaTextbox
    Inherits TextBox
    Implements INotifyPropertyChanged

    Private Const WM_PASTE = 770

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property KeyPressEventHandler As IKeyPressEvent
    Public Property PasteEventHandler As IPasteEvent
    Public Property ValidatingEventHandler As IDoubleValidatingEvent
    ''' <summary>
    ''' True only while the Enter key's form validation runs, so validating code can tell that case
    ''' apart.
    ''' </summary>
    Protected Property IsValidationByEnterForced As Boolean

    Shared Sub New()
        LicenseManager.Validate(GetType(StromaTextbox))
    End Sub

    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        Dim setFocusChangeHandled As Boolean
        Dim processForm As Form
        Select Case e.KeyChar
            Case Chr(Keys.Escape)
                ResetTextBox()
                e.Handled = True
            Case Else
                setFocusChangeHandled = e.KeyChar = Chr(Keys.Enter)
                If setFocusChangeHandled Then
                    e.Handled = True
                    processForm = Me.FindForm()
                    If processForm IsNot Nothing Then
                        IsValidationByEnterForced = True
                        processForm.Validate()
                        IsValidationByEnterForced = False
                    End If
                Else
                    If KeyPressEventHandler IsNot Nothing Then
                        ' The handler sees the text and selection before the character is
                        ' inserted; returning False suppresses the key.
                        e.Handled = Not KeyPressEventHandler.ValidateCharacter(Text, e.KeyChar, SelectionStart, SelectionLength)
                    End If
                End If
        End Select
        MyBase.OnKeyPress(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim isForPaste As Boolean
        isForPaste = m.Msg = WM_PASTE
        If isForPaste Then
            ' A rejected paste returns without calling the base WndProc, so the control never
            ' pastes; with no handler, pasting proceeds normally.
            If PasteEventHandler IsNot Nothing AndAlso _
                    Not PasteEventHandler.HandlePasteEvent(Text, My.Computer.Clipboard.GetText, SelectionStart, SelectionLength) Then
                Exit Sub
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    Protected Sub ResetTextBox()
        Dim hadUndoneText As Boolean
        ' Clearing the undo buffer after undoing keeps a second Escape from flipping the edit
        ' back.
        hadUndoneText = CanUndo
        If hadUndoneText Then
            Undo()
            ClearUndo()
        End If
        SelectAll()
    End Sub
    Private isMoreCarefullyFocusNeeded As Boolean

    Protected Overrides Sub OnLeave(e As EventArgs)
        isMoreCarefullyFocusNeeded = False
        MyBase.OnLeave(e)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        Dim isNoButtonsPressed As Boolean
        ' With a mouse button down, the click would place the caret, so selecting all is left to
        ' OnMouseUp.
        isNoButtonsPressed = MouseButtons = Windows.Forms.MouseButtons.None
        If isNoButtonsPressed Then
            SelectAll()
            isMoreCarefullyFocusNeeded = True
        End If
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        Dim hasNoSelectedText As Boolean
        ' After a click focus the flag is False, so the first mouse-up without a selection selects
        ' all; later clicks place the caret until the control is left.
        hasNoSelectedText = Not isMoreCarefullyFocusNeeded AndAlso SelectionLength = 0
        If hasNoSelectedText Then
            isMoreCarefullyFocusNeeded = True
            SelectAll()
        End If
        MyBase.OnMouseUp(mevent)
    End Sub

End Class
End Namespace
