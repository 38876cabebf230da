' Naturally orders plain strings with the same steps as the hole comparer. Each string is stripped
' and split with the two resource regex patterns, and the pieces are cached per input string. The
' first differing pair of pieces decides, compared as integers when both parse, and descending
' order negates the result. Compare is private behind the interface, so CompareValues is the
' direct entry point.
Imports ZaltaLor.Common.Core
Imports System.Text.RegularExpressions

Namespace Common.Sorting

#Region " NaturalSortingComparer "

    ''' <summary>
    ''' Naturally sorts objects using string types.
    ''' </summary>
    Public Class NaturalSortComparer
        Implements IComparer(Of String)
        Implements IDisposable

        Private _SortOrderAscending As Boolean
        ''' <summary>
        ''' Split pieces keyed by input string. It grows with each distinct value compared and is
        ''' released only by Dispose, after which any comparison fails on the missing dictionary.
        ''' </summary>
        Private _valueCache As Dictionary(Of String, String())

        Public Sub New(ByVal sortOrderAscending As Boolean)
            _SortOrderAscending = sortOrderAscending
            _valueCache = New Dictionary(Of String, String())
        End Sub

        Private Function Compare(left_val As String, right_val As String) As Int32 Implements IComparer(Of String).Compare
            ' Nothing is treated as an empty string, so Nothing and "" compare equal and a null
            ' key never reaches the cache.
            If left_val Is Nothing Then left_val = String.Empty
            If right_val Is Nothing Then right_val = String.Empty

            If left_val = right_val Then
                Return 0
            End If
            Dim leftArr As String() = Nothing
            Dim rightArr As String() = Nothing

            If Not (_valueCache.TryGetValue(left_val, leftArr)) Then
                leftArr = Regex.Split(Regex.Replace(left_val, My.Resources.String_Regex__Replace_NonUnicodeLetters, ""), My.Resources.String_Regex_NumberPattern)
                _valueCache.Add(left_val, leftArr)
            End If

            If Not (_valueCache.TryGetValue(right_val, rightArr)) Then
                rightArr = Regex.Split(Regex.Replace(right_val, My.Resources.String_Regex__Replace_NonUnicodeLetters, ""), My.Resources.String_Regex_NumberPattern)
                _valueCache.Add(right_val, rightArr)
            End If

            Dim rvalue As Int32 = 0

            ' For example, pieces {"A", "2"} against {"A", "12"} skip the equal first pair. Then 2
            ' against 12 gives -1 numerically, where plain string order would have put "12" first.
            For index = 0 To leftArr.Length - 1
                If index > rightArr.Length - 1 Then Exit For
                If leftArr(index) = rightArr(index) Then
                    Continue For
                End If
                rvalue = CompareParts(leftArr(index), rightArr(index))
                If _SortOrderAscending Then
                    Return rvalue
                Else
                    Return -rvalue
                End If
            Next

            ' All shared pieces matched, so the string with more pieces ranks lower and comes
            ' first when ascending.
            If rightArr.Length > leftArr.Length Then
                rvalue = 1
            ElseIf leftArr.Length > rightArr.Length Then
                rvalue = -1
            Else
                rvalue = 0
            End If

            If _SortOrderAscending Then
                Return rvalue
            Else
                Return -rvalue
            End If
        End Function

        Private Shared Function CompareParts(leftValue As String, rightValue As String) As Int32
            Dim rvalue As Int32 = 0
            Dim num1 As Int32
            Dim num2 As Int32

            If Not Int32.TryParse(leftValue, num1) Then
                rvalue = leftValue.CompareTo(rightValue)
            ElseIf Not Int32.TryParse(rightValue, num2) Then
                rvalue = leftValue.CompareTo(rightValue)
            Else
                rvalue = num1.CompareTo(num2)
            End If
            Return rvalue
        End Function

        Public Function CompareValues(ByVal x As String, ByVal y As String) As Int32
            Return Compare(x, y)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _valueCache.Clear()
            _valueCache = Nothing
        End Sub
    End Class

#End Region

End Namespace
