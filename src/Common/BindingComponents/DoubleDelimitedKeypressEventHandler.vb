' Decides whether a keystroke may enter a text box holding numbers separated by semicolons,
' returning True to allow the character. Control keys and digits pass outright; for anything else
' ValidateCharacter builds the text as it would look after the keystroke with InsertUserCharacter,
' splits it on the delimiter, and checks each piece against the current culture's number format,
' negative sign and decimal separator.
Namespace Common.BindingComponents
   Public Class DoubleDelimitedKeyPressEventHandler : Implements IKeyPressEvent

      Private Const Delimiter As Char = ";"c

      Public Function ValidateCharacter(ByVal current_text As String, ByVal user_input_character As Char, ByVal selection_start As Integer, ByVal selection_length As Integer) As Boolean Implements IKeyPressEvent.ValidateCharacter
         Dim result As Boolean

         If Char.IsControl(user_input_character) Then
            result = True
            Return result
         End If

         If Char.IsDigit(user_input_character) Then
            result = True
            Return result
         End If

         Dim user_string As String = InsertUserCharacter(current_text, user_input_character, selection_start, selection_length)

         ' An empty piece, as after a trailing or doubled delimiter, fails to parse like any other
         ' malformed piece.
         Dim array_String As String() = user_string.Split(Delimiter)

         Dim negative_sign As String = CultureHelper.NegativeSign
         Dim decimal_separator As String = CultureHelper.NumberDecimalSeparator
         Dim leftside_parsed_count As Integer = 0

         Dim leftside_parsed As Boolean
         Dim rightside_decimal_separator_found As Boolean

         Dim element As String
         Dim number_of_elements As Integer = array_String.Length

         Dim inner_loop As Integer = 0

         While inner_loop < number_of_elements
            element = array_String(inner_loop)

            Dim d As Double = Double.NaN
            ' The first unparseable piece that matches one of the sign or separator cases below
            ' returns at once, so later pieces go unchecked.
            If Double.TryParse(element, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.CurrentCulture, d) Then
               leftside_parsed_count += 1
            Else

               Dim neg_sign_index As Integer = element.LastIndexOf(negative_sign)
               If user_input_character.ToString = negative_sign AndAlso neg_sign_index = 0 Then
                  result = True
                  Return result
               End If

               ' A negative sign past the start of an unparseable piece, such as "5-3", rejects
               ' the keystroke whatever character was typed.
               leftside_parsed = neg_sign_index > 0

               If leftside_parsed Then
                  result = False
                  Return result
               End If

               rightside_decimal_separator_found = user_input_character.ToString = decimal_separator

               If rightside_decimal_separator_found Then
                  ' A typed separator is accepted when it is the whole piece or the piece contains
                  ' exactly one separator; "1.2.3" falls through to the final check.
                  If element.Length > 1 Then
                     If element.IndexOf(decimal_separator) = element.LastIndexOf(decimal_separator) Then
                        result = True
                        Return result
                     End If
                  Else
                     result = True
                     Return result
                  End If
               End If
            End If
            inner_loop += 1
         End While

         ' Example with '.' as separator: "1.5;2" with ';' typed at the end splits into "1.5", "2"
         ' and ""; two of three parse and the typed character is the delimiter, so it is accepted,
         ' while any other character leaving a bad piece is refused.
         If leftside_parsed_count = array_String.Count Then
            Return True
         Else
            If user_input_character = Delimiter Then
               result = True
            Else
               result = False
            End If
         End If

         Return result
      End Function

      ''' <summary>
      ''' Returns current_text with the selection replaced by the typed character, e.g. "123" with
      ''' start 1, length 1 and '9' gives "193". Start and length must lie inside current_text or
      ''' Remove and Insert throw.
      ''' </summary>
      Private Function InsertUserCharacter(ByVal current_text As String,
                                           ByVal user_input_character As Char,
                                           ByVal selection_start As Integer,
                                           ByVal selection_length As Integer) As String

         Dim new_text As String
         Dim updated_text As String

         updated_text = current_text

         If selection_length > 0 Then
            updated_text = current_text.Remove(selection_start, selection_length)
         End If

         new_text = updated_text.Insert(selection_start, user_input_character)

         Return new_text
      End Function
   End Class
End Namespace
