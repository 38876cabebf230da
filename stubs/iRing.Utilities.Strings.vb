' Stands in for the maker's iRing.Utilities.Strings (outside code that cannot be had): string
' extensions the project calls.
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Global.iRing.Utilities.Strings

    Public Module StringExtensions
        ''' <summary>
        ''' Joins the values into one delimited line.
        ''' </summary>
        <Extension()>
        Public Function ToCsvString(values As IEnumerable(Of String), delimiter As Char) As String
            Return String.Join(delimiter, values)
        End Function

        ''' <summary>
        ''' Replaces every character a file name may not hold with an underscore.
        ''' </summary>
        <Extension()>
        Public Function CleanFileName(name As String) As String
            If name Is Nothing Then Return Nothing
            Dim invalid As Char() = Path.GetInvalidFileNameChars()
            Return New String(name.Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
        End Function
        ''' <summary>
        ''' True when every character is a letter, a digit or one of the allowed strings' characters.
        ''' </summary>
        <Extension()>
        Public Function IsAlphanumeric(value As String, ParamArray allowed() As String) As Boolean
            If value Is Nothing Then Return False
            Dim extra As String = String.Concat(allowed)
            Return value.All(Function(c) Char.IsLetterOrDigit(c) OrElse extra.IndexOf(c) >= 0)
        End Function
        ''' <summary>
        ''' name itself when no existing name matches it; otherwise name followed by the first
        ''' free number after first_number (with a space between when separate is set).
        ''' </summary>
        Public Function GetUniqueName(name As String, existing_names As IEnumerable(Of String), ignore_case As Boolean, first_number As Integer, separate As Boolean) As String
            Dim taken As New HashSet(Of String)(existing_names.Where(Function(n) n IsNot Nothing), If(ignore_case, StringComparer.CurrentCultureIgnoreCase, StringComparer.CurrentCulture))
            If Not taken.Contains(name) Then Return name
            Dim number As Integer = first_number
            Dim candidate As String
            Do
                number += 1
                candidate = name & If(separate, " ", String.Empty) & number.ToString()
            Loop While taken.Contains(candidate)
            Return candidate
        End Function
    End Module

End Namespace
