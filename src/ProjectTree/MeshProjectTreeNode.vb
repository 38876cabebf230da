' Defines the abstract base for mesh nodes in the project tree. Selection, deletion and
' transparency are allowed here, and derived classes supply the color, id, rename permission,
' visibility, mesh classification and both delete forms. The shared constructor validates the
' license once, before any member of the type is first used, and only then reads the group command
' text from resources. A failed validation therefore leaves GROUP_MESHES_COMMAND unset and the
' type unusable.
Imports System.ComponentModel
Imports System.Drawing

Namespace ProjectTree

    ''' <summary>
    ''' These types of nodes support an individual transparency settings that
    ''' can be set at runtime without over-writing the real color.
    ''' </summary>
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class MeshProjectTreeNode
        Inherits AbstractProjectTreeNode
        Implements IRenameable
        Implements IDeleteable
        Implements IVisibleChangeable
        Implements IColorizable
        Implements IClassifyMesh

        Private m_id As String

        ''' <summary>
        ''' Text for the grouping command, read from the project resources once per application
        ''' domain; being ReadOnly, it can only be assigned in the shared constructor.
        ''' </summary>
        Public Shared ReadOnly GROUP_MESHES_COMMAND As String

        Shared Sub New()

            LicenseManager.Validate(GetType(MeshProjectTreeNode))
            GROUP_MESHES_COMMAND = My.Resources.str_Group

        End Sub

        Public MustOverride Property Color As System.Drawing.Color Implements IColorizable.Color
        Public MustOverride Property Id As String Implements IRenameable.Id

        Public Overrides ReadOnly Property AllowSelect() As Boolean
            Get
                Return True
            End Get
        End Property

        Public MustOverride ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
        Public Overridable ReadOnly Property AllowDelete() As Boolean Implements IDeleteable.AllowDelete
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Not Overridable, so every mesh node reports transparency support whatever the subclass.
        ''' </summary>
        Public ReadOnly Property AllowTransparent As Boolean Implements IColorizable.AllowTransparent
            Get
                Return True
            End Get
        End Property
        Public MustOverride Property Visible As Boolean Implements IVisibleChangeable.Visible
        Public MustOverride Sub Delete() Implements IDeleteable.Delete
        Public MustOverride Sub Delete(ByVal confirm_delete As Boolean) Implements IDeleteable.Delete

        ''' <summary>
        ''' Classification reported through IClassifyMesh; Unspecified is 0, so a field of this type
        ''' that is never assigned reads as Unspecified.
        ''' </summary>
        Public Enum MeshTypeValues

            Unspecified = 0
            Voids = 1
            StopeOutlines = 2
            OreContacts = 3

        End Enum
        Public MustOverride Property MeshType As MeshProjectTreeNode.MeshTypeValues Implements IClassifyMesh.MeshType
    End Class

End Namespace
