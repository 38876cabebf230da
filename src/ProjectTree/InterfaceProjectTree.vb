' Declares capability interfaces that project tree nodes can implement for deletion, renaming,
' visibility, colour and mesh classification, with read-only Allow properties reporting whether an
' operation is permitted.
Imports System.Drawing

Namespace ProjectTree


    Public Interface IClassifyMesh
        Property MeshType() As MeshProjectTreeNode.MeshTypeValues
    End Interface
    ''' <summary>
    ''' Bundles colour, transparency, visibility and deletion for a secondary mesh into one
    ''' interface, and NothingToDisplay reports when there is no mesh to show.
    ''' </summary>
    Public Interface ISecondaryMeshDisplay
        Property Color() As Color
        ReadOnly Property AllowTransparent() As Boolean
        Property Visible() As Boolean
        ReadOnly Property NothingToDisplay() As Boolean
        Sub DeleteMesh()
        ReadOnly Property AllowDelete() As Boolean
    End Interface

    Public Interface IDeleteable
        Sub Delete()
        Sub Delete(ByVal confirm_delete As Boolean)
        ReadOnly Property AllowDelete() As Boolean
    End Interface

    Public Interface IRenameable
        Property Id() As String
        ReadOnly Property AllowRename() As Boolean
    End Interface

    Public Interface IVisibleChangeable
        Property Visible() As Boolean
    End Interface

    Public Interface IColorizable
        Property Color() As Color
        ReadOnly Property AllowTransparent() As Boolean
    End Interface

End Namespace
