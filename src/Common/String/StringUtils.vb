Imports System.Globalization

Namespace Common.String
Public Class LocalCurrencyFormatter
    Private m_symbol_formatter As NumberFormatInfo
	Private m_nosymbol_formatter As NumberFormatInfo

	''' <summary>
	''' Formats in the current culture's currency format, or in a copy of it with no symbol.
	''' </summary>
	Public Sub New()
		m_symbol_formatter = CultureInfo.CurrentCulture.NumberFormat
		m_nosymbol_formatter = CType(m_symbol_formatter.Clone(), NumberFormatInfo)
		m_nosymbol_formatter.CurrencySymbol = String.Empty
	End Sub

	Public ReadOnly Property CurrencySymbol As String
		Get
	       	Return m_symbol_formatter.CurrencySymbol
        End Get
    End Property

	''' <summary>
	''' Uses the "C" format, so digits, grouping, negative pattern and symbol all come from the
	''' NumberFormatInfo passed.
	''' </summary>
	Public Function Format(value As Double, number_formatter As NumberFormatInfo) As String
		Return String.Format(number_formatter, "{0:C}", value)
	End Function
    
	Public Function Format(value As Double) As String
		Return Format(value, m_symbol_formatter)
	End Function
    
	''' <summary>
	''' Differs from Format only in which NumberFormatInfo is used.
	''' </summary>
	Public Function FormatWithoutSymbol(value As Double) As String
		Return Format(value, m_nosymbol_formatter)
	End Function

End Class
End Namespace

Namespace Common
Public NotInheritable Class StringUtils
    Private Sub New()
    End Sub

#Region "String Manipulators"
	''' <summary>
	''' A hash that agrees with comparing texts case-insensitively in the current culture;
	''' Nothing gives 0.
	''' </summary>
	Friend Shared Function IgnoreCaseHash(ByVal text As String) As Integer
        If text Is Nothing Then Return 0
        Return StringComparer.CurrentCultureIgnoreCase.GetHashCode(text)
    End Function

	''' <summary>
    ''' Centers a string based on the padding.
    ''' </summary>
    Public Shared Function PadCenter(ByVal s As String, ByVal width As Integer, ByVal c As Char) As String
        ' Nothing, or a width not wider than the string, returns the input unchanged; the string
        ' is never truncated.
        If s Is Nothing OrElse width <= s.Length Then Return s
	  
		Dim padding As Integer = (width - s.Length)
        ' The odd character goes on the right: "ab" at width 5 has padding 3, giving one left and
        ' two right, " ab  ".
        Return s.PadLeft(s.Length + padding \ 2, c).PadRight(width, c)

    End Function

	''' <summary>
	''' Centers a string based upon PadCenter specifying a space as the padding.
	''' </summary>
	Public Shared Function PadCenter(ByVal s As String, ByVal width As Integer) As String
        Return PadCenter(s, width, " "c)
    End Function

	''' <summary>
	''' Takes a string and returns a list of strings which are min sized to be token_size
	''' </summary>
	Public Shared Function TokenizeString(ByVal message As String, ByVal token_size As Integer) As List(Of String)
		' Null or empty input returns Nothing, not an empty list.
		If String.IsNullOrEmpty(message) Then Return Nothing

		Dim result As New List(Of String)
        Dim ix As Integer = 0
        Do
            ' Every token is exactly token_size long, with the last space-padded: "abcde" at size
            ' 2 gives "ab", "cd", "e ". token_size must be at least 1, or ix never advances.
            If message.Length - ix >= token_size Then
                result.Add(message.Substring(ix, token_size))
            Else
                result.Add(message.Substring(ix, message.Length - ix).PadRight(token_size))
            End If
            ix += token_size
        Loop While ix < message.Length

		Return result
    End Function

	Public Shared Function PadStringList(ByVal values As List(Of String), ByVal total_count As Integer, ByVal added_string_char As Char, added_string_size As Integer) As List(Of String)
        ' Zero or a negative count gives an empty list.
        If total_count <= 0 Then Return New List(Of String)

		' Works on a copy, so the caller's list is left as it was.
		Dim result As New List(Of String)(values)
        If total_count = result.Count Then
            'no processing, already at the right amount of tokens.
            Return result

		ElseIf result.Count < total_count Then
            'pad the string.
            For ix As Integer = 1 To (total_count - result.Count)
                'will add the token to the string
                result.Add(New String(added_string_char, added_string_size))
            Next
        ElseIf result.Count > total_count Then
            ' Surplus entries are dropped from the end, keeping the first total_count.
            For ix As Integer = 1 To (values.Count - total_count)
                'remove until we are at the end.
                result.RemoveAt(result.Count - 1)
            Next
        End If

		Return result
    End Function

	
#End Region 'String Manipulators

End Class

End Namespace
