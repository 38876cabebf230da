' Orders Hole objects for a table by one of three keys chosen at construction: the Id compared
' piece by piece in natural order, the length, or the radius. On the Id path, each Id is stripped
' and split with two resource regex patterns, and the pieces are cached per Id. The two piece
' arrays are then walked until a pair differs, and that pair is compared numerically when both
' parse as Int32. The numeric paths compare Double values directly, and descending order is made
' by negating the ascending result. Dispose drops the cache, so no comparison may run after it.
Imports ZaltaLor.Common.Core
Imports System.Text.RegularExpressions

Namespace Common.Sorting

    ''' <summary>
    ''' Compares two hole name strings to determine natural ordering
    ''' </summary>
    ''' <remarks>Example: Ring1 comes before Ring2 and Ring3A comes before Ring3B</remarks>
    Public Class HoleNameNaturalSortComparer
        Implements IComparer(Of Hole)
        Implements IDisposable

        Private _SortOrderAscending As Boolean
        Private _HoleSortOrder As TableSortOptions.HoleSortOrderOptions
        ''' <summary>
        ''' Split pieces keyed by the raw Id. It is filled lazily by Compare_Value and kept until
        ''' Dispose, so each distinct Id is split only once, however often a sort compares it.
        ''' </summary>
        Private _holeNameCache As Dictionary(Of String, String())

        Public Sub New(ByVal sortOrderAscending As Boolean, ByVal holeSortOrder As TableSortOptions.HoleSortOrderOptions)
            _SortOrderAscending = sortOrderAscending
            _HoleSortOrder = holeSortOrder
            _holeNameCache = New Dictionary(Of String, String())
        End Sub

        Private Function Compare_Value(ByVal left_hole As Hole, ByVal right_hole As Hole) As Int32 Implements IComparer(Of Hole).Compare
            Dim SortByHole As Boolean
            Dim left_val As String
            Dim right_val As String
            Dim leftArr As String()
            Dim rightArr As String()
            Dim rvalue As Int32
            Dim retval As Int32
            Dim isNotInCache As Boolean
            Dim leftLength As Double
            Dim rightLength As Double

            If _HoleSortOrder = TableSortOptions.HoleSortOrderOptions.Hole Then
                SortByHole = True

                left_val = left_hole.Id
                right_val = right_hole.Id

                ' Identical Ids return at once, before any regex or cache work.
                If left_val = right_val Then
                    Return 0
                End If

                leftArr = Nothing
                rightArr = Nothing

                isNotInCache = Not _holeNameCache.TryGetValue(left_val, leftArr)

                If isNotInCache Then
                    ' Regex.Replace strips whatever matches the first resource pattern. The rest is then
                    ' split on the number pattern, and the pieces are compared pair by pair below.
                    leftArr = Regex.Split(Regex.Replace(left_val, My.Resources.String_Regex__Replace_NonUnicodeLetters, ""), My.Resources.String_Regex_NumberPattern)
                    _holeNameCache.Add(left_val, leftArr)
                End If

                If Not _holeNameCache.TryGetValue(right_val, rightArr) Then
                    rightArr = Regex.Split(Regex.Replace(right_val, My.Resources.String_Regex__Replace_NonUnicodeLetters, ""), My.Resources.String_Regex_NumberPattern)
                    _holeNameCache.Add(right_val, rightArr)
                End If

                rvalue = 0

                ' The first differing pair decides. If the pieces were {"Ring", "3"} and {"Ring",
                ' "10"}, the first pair is equal and skipped. Then 3 and 10 parse as integers and
                ' give -1, so the first hole sorts first when ascending and last when descending.
                For index = 0 To leftArr.Length - 1
                    If index > rightArr.Length - 1 Then Exit For
                    If leftArr(index) = rightArr(index) Then
                        Continue For
                    End If
                    rvalue = Compare(leftArr(index), rightArr(index))
                    If _SortOrderAscending Then
                        Return rvalue
                    Else
                        Return -rvalue
                    End If
                Next

                ' Reached only when every shared piece matched. The Id that split into more pieces
                ' gets the lower rank, so it comes first in ascending order.
                If rightArr.Length > leftArr.Length Then
                    rvalue = 1
                ElseIf leftArr.Length > rightArr.Length Then
                    rvalue = -1
                Else
                    rvalue = 0
                End If

            ElseIf _HoleSortOrder = TableSortOptions.HoleSortOrderOptions.Length Then
                SortByHole = False

                leftLength = left_hole.length
                rightLength = right_hole.length
            ElseIf _HoleSortOrder = TableSortOptions.HoleSortOrderOptions.Diameter Then
                SortByHole = False

                ' Diameter order uses Radius on both sides, so the ranking follows diameter.
                leftLength = left_hole.Radius
                rightLength = right_hole.Radius
            Else
                ' Any other enum value leaves both keys at zero, so every pair compares equal.
                SortByHole = False
                leftLength = 0
                rightLength = 0
            End If

            If Not SortByHole Then
                ' This is exact Double equality, so values that differ only by rounding still give
                ' a nonzero result.
                If leftLength = rightLength Then
                    Return 0
                End If

                If leftLength < rightLength Then
                    If Not (_SortOrderAscending) Then
                        retval = 1
                    Else
                        retval = -1
                    End If
                Else
                    If Not (_SortOrderAscending) Then
                        retval = -1
                    Else
                        retval = 1
                    End If
                End If
                Return retval
            End If

            If _SortOrderAscending Then
                Return rvalue
            Else
                Return -rvalue
            End If
        End Function

        ''' <summary>
        ''' Compares two split pieces. When both parse as Int32 the comparison is numeric, so "9"
        ''' sorts before "10". Otherwise it uses culture-aware String.CompareTo, so a number against
        ''' text falls back to string order.
        ''' </summary>
        Private Shared Function Compare(ByVal leftValue As String, ByVal rightValue As String) As Int32
            Dim rvalue As Int32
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

        Public Sub Dispose() Implements IDisposable.Dispose
            _holeNameCache.Clear()
            _holeNameCache = Nothing
        End Sub
    End Class

End Namespace
