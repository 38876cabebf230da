' Stands in for the maker's iRing.Utilities.EqualityComparers (outside code that cannot be had).
Namespace Global.iRing.Utilities.EqualityComparers

    ''' <summary>
    ''' Doubles closer than the tolerance are equal. All values share one hash code, because a
    ''' tolerance does not partition the numbers; Distinct then compares each pair.
    ''' </summary>
    Public Class DoubleEqualityComparer
        Implements IEqualityComparer(Of Double)

        Private ReadOnly _tolerance As Double

        Public Sub New(tolerance As Double)
            _tolerance = tolerance
        End Sub

        Public Overloads Function Equals(x As Double, y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
            Return x = y OrElse System.Math.Abs(x - y) < _tolerance OrElse (Double.IsNaN(x) AndAlso Double.IsNaN(y))
        End Function

        Public Overloads Function GetHashCode(obj As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
            Return 0
        End Function
    End Class

End Namespace
