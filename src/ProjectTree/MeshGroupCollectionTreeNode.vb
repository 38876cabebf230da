' Abstract collection entry for a group of meshes that can be renamed, coloured, deleted and
' classified. It fixes selection, rename, transparency and delete permission to True and leaves
' id, colour, mesh type, both Delete overloads and group-wide transparency to subclasses.
Imports DevComponents.DotNetBar
Imports System.ComponentModel

Namespace ProjectTree
    ''' <summary>
    ''' A collection of generic meshes.
    ''' </summary>
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class MeshGroupCollectionTreeNode
        Inherits CollectionTreeNode
        Implements IRenameable
        Implements IColorizable
        Implements IClassifyMesh
        Implements IDeleteable

        ''' <summary>
        ''' Uses the same enum from MeshProjectTreeNode as ComparisonMeshTreeNode.MeshType, so
        ''' groups and single mesh entries share one classification.
        ''' </summary>
        Public MustOverride Property MeshType As MeshProjectTreeNode.MeshTypeValues Implements IClassifyMesh.MeshType

        ''' <summary>
        ''' Set the transparency of all underlying meshes.
        ''' </summary>
        Public MustOverride Sub SetTransparencyOfAllMeshes(value As Boolean)

        ''' <summary>
        ''' Only forwards the name to the collection base. Subclasses still have to supply Id, Color
        ''' and MeshType.
        ''' </summary>
        Public Sub New(ByVal name As String)
            MyBase.New(name)

        End Sub

        Public Overrides ReadOnly Property AllowSelect As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
            Get
                Return True
            End Get
        End Property

        Public MustOverride Property Id As String Implements IRenameable.Id

        Public ReadOnly Property AllowTransparent As Boolean Implements IColorizable.AllowTransparent
            Get
                Return True
            End Get
        End Property

        Public MustOverride Property Color As System.Drawing.Color Implements IColorizable.Color

        ''' <summary>
        ''' Not Overridable, unlike the Delete methods, so every mesh group reports that it may be
        ''' deleted.
        ''' </summary>
        Public ReadOnly Property AllowDelete As Boolean Implements IDeleteable.AllowDelete
            Get
                Return True
            End Get
        End Property

        Public MustOverride Sub Delete() Implements IDeleteable.Delete

        Public MustOverride Sub Delete(confirm_delete As Boolean) Implements IDeleteable.Delete

        ''' <summary>
        ''' One-time license check that runs before any subclass instance is first created. If it
        ''' fails, the whole mesh-group hierarchy becomes unusable.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(MeshGroupCollectionTreeNode))
        End Sub
    End Class
End Namespace
