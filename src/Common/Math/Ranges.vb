' Static helpers that pin a comparable value into bounds and turn a sequence of doubles into its
' running totals.
Namespace Common.Math
Public NotInheritable Class Ranges

    Private Sub New()
    End Sub

    Public Shared Function Clamp(Of T As IComparable(Of T))(minimum_value As T, maximum_value As T, value As T) As T
        If value.CompareTo(minimum_value) < 0 Then Return minimum_value
        If value.CompareTo(maximum_value) > 0 Then Return maximum_value
        Return value
    End Function

    ''' <summary>
    ''' A null sequence gives Nothing, an empty one an empty list; for example 1, 2, 3 gives 1, 3,
    ''' 6.
    ''' </summary>
    Public Shared Function CumulativeSum(sequence As IEnumerable(Of Double)) As IEnumerable(Of Double)
        If sequence Is Nothing Then Return Nothing
        Dim runningTotal As Double = 0
        Dim cumSum As New List(Of Double)

        For Each value In sequence
            runningTotal += value
            cumSum.Add(runningTotal)
        Next
        Return cumSum
    End Function
End Class
End Namespace
