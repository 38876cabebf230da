Imports iRing.Utilities

Namespace Common.Math.Geometry
    ''' <summary>
    ''' Holds three vertex indices as an immutable ordered triple, compared by value rather than by
    ''' reference.
    ''' </summary>
    Public Class TrianglePointIndexSet

        Public ReadOnly Property P1 As Integer
        Public ReadOnly Property P2 As Integer
        Public ReadOnly Property P3 As Integer

        Public Sub New(p1 As Integer, p2 As Integer, p3 As Integer)
            Me.P1 = p1
            Me.P2 = p2
            Me.P3 = p3
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean

            ' A Nothing argument or an object of any other type fails this test and yields False.
            If TypeOf obj IsNot TrianglePointIndexSet Then
                Return False
            End If

            ' The comparison is order-sensitive, so (1, 2, 3) does not equal (2, 3, 1).
            ' GetHashCode hashes the same ordered triple to match.
            If Me.P1 = DirectCast(obj, TrianglePointIndexSet).P1 AndAlso
                    Me.P2 = DirectCast(obj, TrianglePointIndexSet).P2 AndAlso
                    Me.P3 = DirectCast(obj, TrianglePointIndexSet).P3 Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Equal triples pass identical arguments here, so equal instances always share a hash
            ' code.
            Return HashCodes.CreateHashCode(Me.P1, Me.P2, Me.P3)
        End Function


        ''' <summary>
        ''' Only the indices are compared, so a triple of distinct indices counts as non-degenerate
        ''' even when its points coincide.
        ''' </summary>
        Public Function isDegenerate() As Boolean

            ' Any repeated index leaves fewer than three distinct vertices, e.g. (4, 4, 7).
            If (Me.P1 = Me.P2) OrElse (Me.P1 = Me.P3) OrElse (Me.P2 = Me.P3) Then
                Return True
            End If

            Return False

        End Function

    End Class
End Namespace
