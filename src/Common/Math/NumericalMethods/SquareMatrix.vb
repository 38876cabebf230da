Namespace Common.Math.NumericalMethods
''' <summary>
''' A square matrix of doubles, as BestFit solves its normal equations with it.
''' </summary>
Public Class SquareMatrix

    ''' <summary>
    ''' Row and column indexes both run from 0 to size - 1. The field is ReadOnly, so the array's
    ''' shape never changes, though its elements are written through Item.
    ''' </summary>
    Private ReadOnly values As Double(,)

    ''' <summary>
    ''' A size x size matrix of zeros.
    ''' </summary>
    Public Sub New(size As Integer)
        ' Visual Basic array bounds are upper bounds, so size - 1 gives exactly size rows and
        ' columns; a size of 0 gives an empty matrix.
        values = New Double(size - 1, size - 1) {}
    End Sub

    Default Public Property Item(row As Integer, col As Integer) As Double
        Get
            Return values(row, col)
        End Get
        Set(value As Double)
            values(row, col) = value
        End Set
    End Property

    Public ReadOnly Property rowLength As Integer
        Get
            Return values.GetLength(0)
        End Get
    End Property

    Public ReadOnly Property colLength As Integer
        Get
            Return values.GetLength(1)
        End Get
    End Property

    ''' <summary>
    ''' Gauss-Jordan elimination with partial pivoting; a singular matrix throws.
    ''' </summary>
    Public Shared Function Inverse(m As SquareMatrix) As SquareMatrix
        Dim n As Integer = m.rowLength
        ' The clone leaves the input matrix unchanged. result starts as the identity and receives
        ' every row operation applied to a, so once a is reduced to the identity, result holds the
        ' inverse.
        Dim a As Double(,) = CType(m.values.Clone(), Double(,))
        Dim result As New SquareMatrix(n)
        For i As Integer = 0 To n - 1
            result(i, i) = 1
        Next
        For c As Integer = 0 To n - 1
            ' Partial pivoting picks the row at or below c with the largest absolute entry in
            ' column c. For a column of 0.1 and -3 below it, row c + 1 (the -3) is chosen.
            Dim pivot As Integer = c
            For r As Integer = c + 1 To n - 1
                If System.Math.Abs(a(r, c)) > System.Math.Abs(a(pivot, c)) Then pivot = r
            Next
            ' Only an exact zero pivot throws; a tiny nonzero pivot is used and can give very
            ' large entries.
            If a(pivot, c) = 0 Then Throw New InvalidOperationException("The matrix is singular.")
            For k As Integer = 0 To n - 1
                ' Rows c and pivot are swapped in both matrices so they stay in step; when pivot
                ' equals c the swap changes nothing.
                Dim t As Double = a(c, k) : a(c, k) = a(pivot, k) : a(pivot, k) = t
                t = result(c, k) : result(c, k) = result(pivot, k) : result(pivot, k) = t
            Next
            ' The pivot is saved first because the loop divides a(c, c) itself, after which the
            ' entry reads 1.
            Dim d As Double = a(c, c)
            For k As Integer = 0 To n - 1
                a(c, k) /= d
                result(c, k) /= d
            Next
            For r As Integer = 0 To n - 1
                ' Every other row is cleared, above as well as below, which is what leaves the
                ' identity rather than a triangle.
                If r <> c AndAlso a(r, c) <> 0 Then
                    ' f is captured before the loop because a(r, c) becomes zero when k reaches c.
                    Dim f As Double = a(r, c)
                    For k As Integer = 0 To n - 1
                        a(r, k) -= f * a(c, k)
                        result(r, k) -= f * result(c, k)
                    Next
                End If
            Next
        Next
        Return result
    End Function

End Class
End Namespace
