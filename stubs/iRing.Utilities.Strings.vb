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
    End Module

End Namespace
