Namespace Common.BindingComponents
    ''' <summary>
    ''' A StromaTextbox that takes whole numbers only: digits, control keys and a leading negative sign.
    ''' </summary>
    Public Class IntegerTextBox
        Inherits StromaTextbox
        Implements IKeyPressEvent

        Public Sub New()
            KeyPressEventHandler = Me
        End Sub

        Private Function ValidateCharacter(current_text As String, user_input_character As Char, selection_start As Integer, selection_length As Integer) As Boolean Implements IKeyPressEvent.ValidateCharacter
            If Char.IsControl(user_input_character) OrElse Char.IsDigit(user_input_character) Then Return True
            Return user_input_character = CultureHelper.NegativeSign AndAlso selection_start = 0 AndAlso Not current_text.Remove(selection_start, selection_length).Contains(CultureHelper.NegativeSign)
        End Function
    End Class
End Namespace
