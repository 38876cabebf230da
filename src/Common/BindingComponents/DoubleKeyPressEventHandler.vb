' Decides, one keystroke at a time, whether a character may enter a box that holds a double. It
' first builds the text as it would read once the character replaces the current selection. It
' then checks that candidate against the culture's minus sign and decimal separator from
' CultureHelper.
Imports System.ComponentModel
Imports ZaltaLor.Common

Namespace Common.BindingComponents
    <LicenseProvider(GetType(DynamicLicenseProvider))>
    Public Class DoubleKeyPressEventHandler
        Implements IKeyPressEvent

        Shared Sub New()
            LicenseManager.Validate(GetType(DoubleKeyPressEventHandler))
        End Sub

        ''' <summary>
        ''' Validates the user's key press to a double expression.
        ''' </summary>
        ''' <param name="current_text"></param>
        ''' <param name="user_input_character"></param>
        ''' <param name="selection_start"></param>
        ''' <param name="selection_length"></param>
        ''' <returns></returns>
        Public Function ValidateCharacter(current_text As String, user_input_character As Char, selection_start As Integer, selection_length As Integer) As Boolean Implements IKeyPressEvent.ValidateCharacter
            Dim negative_sign As String = CultureHelper.NegativeSign
            ' Runs before any check, so selection_start and selection_start plus selection_length
            ' must lie within current_text, or Remove and Insert throw even for a control key.
            Dim calculated_text As String = CalculateText(current_text, user_input_character, selection_start, selection_length)

            ' Let the following keys pass to Validating event.
            If Char.IsControl(user_input_character) Then
                Return True
            End If

            If Char.IsDigit(user_input_character) Then
                Return True
            End If

            ' Rejects a minus sign anywhere past the first position. For example, "12" with the
            ' caret at 1 and "-" typed gives "1-2", index 1, so the key is refused.
            If calculated_text.LastIndexOf(negative_sign) > 0 Then
                Return False
            End If

            ' A minus sign is accepted only with the caret at the very start.
            If user_input_character = negative_sign AndAlso selection_start = 0 Then
                Return True
            End If

            Dim decimal_separator As String = CultureHelper.NumberDecimalSeparator

            If user_input_character = decimal_separator Then
                ' A lone separator typed into an empty box gives a one-character text and passes.
                ' Longer text passes only if the separator occurs once: "1.5" with "." typed at
                ' the end gives "1.5.", first index 1 and last index 3, so it is refused.
                If calculated_text.Length > 1 Then
                    If calculated_text.IndexOf(decimal_separator) = calculated_text.LastIndexOf(decimal_separator) Then
                        Return True
                    End If
                Else
                    Return True
                End If
            End If

            ' Letters and any other symbols fall through to here and are refused.
            Return False
        End Function

        ''' <summary>
        ''' Replaces the selected span with the typed character. With no selection, the character is
        ''' only inserted at the caret.
        ''' </summary>
        Private Function CalculateText(current_text As String, user_input_character As Char, selection_start As Integer, selection_length As Integer) As String
            Dim calculated_text As String = current_text

            If selection_length > 0 Then
                calculated_text = current_text.Remove(selection_start, selection_length)
            End If

            Return calculated_text.Insert(selection_start, CStr(user_input_character))
        End Function
    End Class
End Namespace
