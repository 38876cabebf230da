' Stands in for the maker's iRing.Utilities.Helpers (outside code that cannot be had): sparse
' dictionary look-up, the culture's decimal separator and the text look-up of its language manager.
Imports System.Globalization

Namespace Global.iRing.Utilities.Helpers

    Public NotInheritable Class DictionaryHelpers
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A sparse dictionary holds a value only where it changes: the value for key is the one
        ''' stored under the largest key not above it. Throws KeyNotFoundException when key lies
        ''' below every stored key.
        ''' </summary>
        Public Shared Function RetrieveValueFromSparseDictionary(Of TValue)(dictionary As IDictionary(Of Integer, TValue), key As Integer) As TValue
            Dim found As Boolean = False
            Dim bestKey As Integer
            For Each k As Integer In dictionary.Keys
                If k <= key AndAlso (Not found OrElse k > bestKey) Then
                    bestKey = k
                    found = True
                End If
            Next
            If Not found Then Throw New KeyNotFoundException(key.ToString(CultureInfo.InvariantCulture))
            Return dictionary(bestKey)
        End Function
    End Class

    Public NotInheritable Class CultureHelper
        Private Sub New()
        End Sub

        Public Shared Function GetNumberDecimalSeparator() As String
            Return Global.ZaltaLor.Common.CultureHelper.NumberDecimalSeparator
        End Function
    End Class

    ''' <summary>
    ''' Texts by key for the current language. Only the invariant texts the project asks for are
    ''' held; an unknown key returns the key itself.
    ''' </summary>
    Public NotInheritable Class LanguageManager
        Private Shared ReadOnly _instance As New LanguageManager()
        Private ReadOnly _texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Math_FormatSpecifier", "N{0}"}}

        Private Sub New()
        End Sub

        Public Shared Function GetInstance() As LanguageManager
            Return _instance
        End Function

        Public Function GetText(key As String) As String
            Dim text As String = Nothing
            If key IsNot Nothing AndAlso _texts.TryGetValue(key, text) Then Return text
            Return key
        End Function
    End Class

End Namespace
