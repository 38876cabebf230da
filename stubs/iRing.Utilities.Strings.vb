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
    End Module

End Namespace
