' Represents an undirected edge between two vertex indices, stored with the smaller index first so
' both orders of the same pair compare and hash alike.
Namespace Common.Math.Geometry

    Friend Structure EdgeIndexSet
        Private _i0 As Integer
        Private _i1 As Integer

        Public ReadOnly Property I0 As Integer
            Get
                Return _i0
            End Get
        End Property

        Public ReadOnly Property I1 As Integer
            Get
                Return _i1
            End Get
        End Property

        ''' <summary>
        ''' The ordering here is what lets Equals compare fields directly: New(5, 3) and New(3, 5)
        ''' both store I0 = 3 and I1 = 5.
        ''' </summary>
        Public Sub New(i As Integer, j As Integer)
            If i < j Then
                _i0 = i
                _i1 = j
            Else
                _i1 = i
                _i0 = j
            End If
        End Sub

        ''' <summary>
        ''' Any argument other than I0 returns I0, even one that is not on the edge.
        ''' </summary>
        Public Function Other(i As Integer) As Integer
            Dim isFirst As Boolean = i = _i0
            If isFirst Then
                Return _i1
            End If
            Return _i0
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is EdgeIndexSet Then
                Return False
            End If

            Dim edge = DirectCast(obj, EdgeIndexSet)

            If _i0 <> edge._i0 OrElse _i1 <> edge._i1 Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' XOR suits the normalised pair; an edge with equal indices hashes to 0.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return _i0.GetHashCode() Xor _i1.GetHashCode()
        End Function
    End Structure
End Namespace
