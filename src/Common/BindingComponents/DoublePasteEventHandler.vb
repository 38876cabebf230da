' Decides whether a paste into a double box is allowed. It builds the text as it would read after
' the pasted string replaces the selection. It accepts the paste only if Double.TryParse reads
' that whole result with the current culture.
Imports System.ComponentModel
Imports ZaltaLor.Common

Namespace Common.BindingComponents

    <LicenseProvider(GetType(DynamicLicenseProvider))>
    Public Class DoublePasteEventHandler
        Implements IPasteEvent

        Shared Sub New()
            LicenseManager.Validate(GetType(DoublePasteEventHandler))
        End Sub

        ''' <summary>
        ''' Applies the paste event to the existing string and passes it to the Double.TryParse statement.
        ''' </summary>
        ''' <param name="currentText"></param>
        ''' <param name="pastedText"></param>
        ''' <param name="selectionStart"></param>
        ''' <param name="selectionLength"></param>
        ''' <returns></returns>
        Public Function HandlePasteEvent(currentText As String, pastedText As String, selectionStart As Integer, selectionLength As Integer) As Boolean Implements IPasteEvent.HandlePasteEvent
            Dim calculated_text As String = CalculateText(currentText, pastedText, selectionStart, selectionLength)
            Dim parsed_value As Double
            ' For example, "12" with "3.5" pasted at 1 and nothing selected gives "13.52", which
            ' parses where "." is the decimal separator. A result that is empty or holds only a
            ' minus sign fails.
            Dim can_convert As Boolean = Double.TryParse(calculated_text, parsed_value)

            If can_convert Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Same replace-then-insert step as the key press handler. Indices outside currentText make
        ''' Remove or Insert throw.
        ''' </summary>
        Private Function CalculateText(currentText As String, pastedText As String, selectionStart As Integer, selectionLength As Integer) As String
            Dim calculated_text As String = currentText

            If selectionLength > 0 Then
                calculated_text = currentText.Remove(selectionStart, selectionLength)
            End If

            Return calculated_text.Insert(selectionStart, pastedText)
        End Function
    End Class
End Namespace
