' Stands in for the maker's utility library iRing.Utilities (outside code that cannot be had):
' hash-code combining, sequence comparison and currency formatting, as the project calls them.
Imports System.Globalization

Namespace Global.iRing.Utilities

    ''' <summary>
    ''' Combines the hash codes of the values given into one. Sequences (other than strings) add
    ''' each of their items, so two lists with equal items give the same code.
    ''' </summary>
    Public NotInheritable Class HashCodes
        Private Sub New()
        End Sub

        Public Shared Function CreateHashCode(ParamArray values() As Object) As Integer
            Dim hash As Long = 17
            If values IsNot Nothing Then
                For Each value As Object In values
                    hash = Combine(hash, value)
                Next
            End If
            Return CInt(hash)
        End Function

        ' The running value stays below 2^31 in size, so the Long arithmetic never overflows.
        Private Shared Function Combine(hash As Long, value As Object) As Long
            If TypeOf value Is IEnumerable AndAlso Not TypeOf value Is String Then
                For Each item As Object In DirectCast(value, IEnumerable)
                    hash = Combine(hash, item)
                Next
                Return hash
            End If
            Dim code As Integer = If(value Is Nothing, 0, value.GetHashCode())
            Return (hash * 31 + code) Mod Integer.MaxValue
        End Function
    End Class

    ''' <summary>
    ''' Item-by-item comparison of two sequences; two Nothing sequences are equal.
    ''' </summary>
    Public NotInheritable Class SequenceUtils
        Private Sub New()
        End Sub

        Public Shared Function AreEnumerablesEqual(Of T)(first As IEnumerable(Of T), second As IEnumerable(Of T)) As Boolean
            If first Is Nothing OrElse second Is Nothing Then Return first Is second
            Return first.SequenceEqual(second)
        End Function

        Public Shared Function AreSequencesEqual(Of T)(first As IEnumerable(Of T), second As IEnumerable(Of T)) As Boolean
            Return AreEnumerablesEqual(first, second)
        End Function
    End Class

    ''' <summary>
    ''' Formats amounts as currency in the current culture.
    ''' </summary>
    Public Class CurrencyFormatter
        Public Function Format(value As Double) As String
            Return String.Format(CultureInfo.CurrentCulture, "{0:C}", value)
        End Function
    End Class

End Namespace
