Namespace Common
Namespace BindingComponents

    Public Interface IKeyPressEvent
        ''' <summary>
        ''' Allows you to intercept a key press event, returns False if the key press is accepted, otherwise return True
        ''' </summary>
        Function ValidateCharacter(current_text As String, user_input_character As Char, selection_start As Integer, selection_length As Integer) As Boolean
    End Interface

    Public Interface IDoubleValidatingEvent
        ''' <summary>
        ''' Receives the entered value as unparsed text, which may be empty or non-numeric.
        ''' </summary>
        Function CancelValidatingEvent(user_value As String) As Boolean
    End Interface

    Public Interface IPasteEvent
        ''' <summary>
        ''' Takes the same selection start and length as ValidateCharacter, so a paste can replace
        ''' selected text.
        ''' </summary>
        Function HandlePasteEvent(currentText As String, pastedText As String, selectionStart As Integer, selectionLength As Integer) As Boolean
    End Interface

End Namespace
End Namespace
