
Namespace ProjectTree
    ''' <summary>
    ''' Node that groups other nodes under the collection's name.
    ''' </summary>
    Public MustInherit Class CollectionTreeNode
        Inherits AbstractProjectTreeNode

        Private ReadOnly _Name As String

        Public Sub New(ByVal name As String)
            _Name = name
        End Sub

        Public Overrides ReadOnly Property Text() As String
            Get
                Return _Name
            End Get
        End Property

    End Class
End Namespace
