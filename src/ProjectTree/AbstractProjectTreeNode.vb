
Namespace ProjectTree
    ''' <summary>
    ''' Base of every project tree node: the text, status, selection and enabled state the tree shows,
    ''' and the links to parent and children. Changes are reported through the ProjectTreeRoot above
    ''' the node, which raises TreeNodeContentsChanged.
    ''' </summary>
    Public MustInherit Class AbstractProjectTreeNode

        Public Enum StatusTypes
            NoStatus
            WarningStatus
        End Enum

        ''' <summary>
        ''' While True the node follows the object it shows; GenericProjectTreeNode takes a new
        ''' BlastObject only then.
        ''' </summary>
        Protected _Dev As Boolean = True

        Private _Parent As AbstractProjectTreeNode

        Private ReadOnly _Nodes As New List(Of AbstractProjectTreeNode)

        Public MustOverride ReadOnly Property Text() As String

        Public MustOverride ReadOnly Property Status() As StatusTypes

        Public Overridable ReadOnly Property AllowSelect() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property Enabled() As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Parent() As AbstractProjectTreeNode
            Get
                Return _Parent
            End Get
        End Property

        Public ReadOnly Property ChildCount() As Integer
            Get
                Return _Nodes.Count
            End Get
        End Property

        ''' <summary>
        ''' The root this node hangs under, or Nothing while it is not in a project tree.
        ''' </summary>
        Protected ReadOnly Property _RootProject() As ProjectTreeRoot
            Get
                Dim node As AbstractProjectTreeNode = Me
                While node IsNot Nothing AndAlso TypeOf node IsNot ProjectTreeRoot
                    node = node._Parent
                End While
                Return DirectCast(node, ProjectTreeRoot)
            End Get
        End Property

        ''' <summary>
        ''' Hangs node under this one. This node's text may depend on its children, so it is updated.
        ''' </summary>
        Public Sub AddNode(ByVal node As AbstractProjectTreeNode)
            node._Parent = Me
            _Nodes.Add(node)
            Me.Update()
        End Sub

        ''' <summary>
        ''' Tells the tree that this node's text, status or state changed.
        ''' </summary>
        Public Sub Update()
            Dim root As ProjectTreeRoot = _RootProject
            If root IsNot Nothing Then root._TreeNodeContentsChangedEvent(Me)
        End Sub

    End Class
End Namespace
