' Abstract base for reference-line nodes that fixes AllowDelete to True. Derived classes supply
' the id, rename permission, visibility and both delete forms. It overrides neither AllowSelect
' nor Status, so those come from AbstractProjectTreeNode. License validation runs once in the
' shared constructor.
Imports System.ComponentModel

Namespace ProjectTree
    ''' <summary>
    ''' Useful to share code between ring sets and scenarios.
    ''' </summary>
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class ReferenceLineProjectTreeNode
        Inherits AbstractProjectTreeNode
        Implements IDeleteable
        Implements IRenameable
        Implements IVisibleChangeable

        Shared Sub New()

            LicenseManager.Validate(GetType(ReferenceLineProjectTreeNode))

        End Sub

        Public MustOverride Property Id() As String Implements IRenameable.Id
        Public MustOverride ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
        ''' <summary>
        ''' Not Overridable, so no derived node can refuse deletion through this flag.
        ''' </summary>
        Public ReadOnly Property AllowDelete() As Boolean Implements IDeleteable.AllowDelete
            Get
                Return True
            End Get
        End Property
        Public MustOverride Property Visible As Boolean Implements IVisibleChangeable.Visible
        Public MustOverride Sub Delete() Implements IDeleteable.Delete
        Public MustOverride Sub Delete(ByVal confirm_delete As Boolean) Implements IDeleteable.Delete

    End Class

End Namespace
