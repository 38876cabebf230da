' Abstract base for single mesh entries. It fixes selection, deletion and transparency permission
' to True and leaves colour, id, rename permission, visibility, mesh classification and both
' Delete overloads to subclasses. Those members satisfy the rename, delete, visibility, colour and
' mesh-classification interfaces, so subclasses complete all five by overriding them.
Imports System.ComponentModel
Imports System.Drawing
Imports DevComponents.DotNetBar

Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class ComparisonMeshTreeNode
        Inherits AbstractProjectTreeNode
        Implements IRenameable
        Implements IDeleteable
        Implements IVisibleChangeable
        Implements IColorizable
        Implements IClassifyMesh

        Public Enum MeshTypeValues
            Unspecified
            Voids
            StopeOutlines
            OreContacts
        End Enum

        Private _Text As String

        Public MustOverride Property Color As System.Drawing.Color Implements IColorizable.Color
        Public MustOverride Property Id As String Implements IRenameable.Id
        Public Overrides ReadOnly Property AllowSelect As Boolean
            Get
                Return True
            End Get
        End Property
        Public MustOverride ReadOnly Property AllowRename As Boolean Implements IRenameable.AllowRename
        Public Overridable ReadOnly Property AllowDelete As Boolean Implements IDeleteable.AllowDelete
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property AllowTransparent As Boolean Implements IColorizable.AllowTransparent
            Get
                Return True
            End Get
        End Property
        Public MustOverride Property Visible As Boolean Implements IVisibleChangeable.Visible

        Public MustOverride Sub Delete() Implements IDeleteable.Delete
        Public MustOverride Sub Delete(confirm_delete As Boolean) Implements IDeleteable.Delete
        ''' <summary>
        ''' Typed by the enum nested in MeshProjectTreeNode, not by MeshTypeValues declared above,
        ''' so overrides must use values of that other enum.
        ''' </summary>
        Public MustOverride Property MeshType As MeshProjectTreeNode.MeshTypeValues Implements IClassifyMesh.MeshType

        ''' <summary>
        ''' Read from the project resources once, when the type is initialized, and shared by every
        ''' subclass instance.
        ''' </summary>
        Public Shared ReadOnly GROUP_MESHES_COMMAND As String = My.Resources.str_Group

        ''' <summary>
        ''' Runs no later than the first time a subclass constructor calls into this base, so a
        ''' missing license stops every derived mesh node from being created.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(ComparisonMeshTreeNode))
        End Sub

    End Class


End Namespace
