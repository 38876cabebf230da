' Abstract base for collection nodes holding plane groups, built on CollectionTreeNode. Renaming,
' deletion and transparency are always allowed and cannot be overridden, and AllowSelect returns
' True. Derived classes supply the id, the color, both delete actions and
' SetTransparencyOfAllPlanes, which takes a single Boolean for the whole collection. The license
' is checked once in the shared constructor before the type is first used.
Imports System.ComponentModel

Namespace ProjectTree
    ''' <summary>
    ''' For collections of plane groups that have transparency settings.
    ''' </summary>
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class PlaneGroupCollectionTreeNode
        Inherits CollectionTreeNode
        Implements IRenameable
        Implements IColorizable
        Implements IDeleteable

        Shared Sub New()

            LicenseManager.Validate(GetType(PlaneGroupCollectionTreeNode))

        End Sub

        ''' <summary>
        ''' The name is only forwarded to the base constructor; this class keeps no copy of it.
        ''' </summary>
        Public Sub New(ByVal name As String)

            MyBase.New(name)

        End Sub
        Public Overrides ReadOnly Property AllowSelect() As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property AllowTransparent As Boolean Implements IColorizable.AllowTransparent
            Get
                Return True
            End Get
        End Property

        Public MustOverride Property Id As String Implements IRenameable.Id
        Public MustOverride Property Color As System.Drawing.Color Implements IColorizable.Color
        Public MustOverride Sub SetTransparencyOfAllPlanes(ByVal value As Boolean)
        Public ReadOnly Property AllowDelete As Boolean Implements IDeleteable.AllowDelete
            Get
                Return True
            End Get
        End Property

        Public MustOverride Sub Delete() Implements IDeleteable.Delete

        Public MustOverride Sub Delete(ByVal confirm_delete As Boolean) Implements IDeleteable.Delete
    End Class

End Namespace
