' Stands in for the maker's utility library iRing.Utilities (outside code that cannot be had):
' hash-code combining, currency formatting and property names, as the project calls them.
Imports System.Globalization
Imports System.Linq.Expressions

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
    ''' Formats amounts as currency in the current culture.
    ''' </summary>
    Public Class CurrencyFormatter
        Public Function Format(value As Double) As String
            Return String.Format(CultureInfo.CurrentCulture, "{0:C}", value)
        End Function
    End Class

    Public Module PropertyNames
        ''' <summary>
        ''' The name of the property a lambda reads, e.g. "Color" for Function() Me.Color.
        ''' </summary>
        Public Function GetPropertyName(Of T)(expression As Expression(Of Func(Of T))) As String
            Dim body As Expression = expression.Body
            If TypeOf body Is UnaryExpression Then body = DirectCast(body, UnaryExpression).Operand
            Return DirectCast(body, MemberExpression).Member.Name
        End Function
    End Module

End Namespace
