' Abstract base for a ring set node. It is selectable; everything else is left to derived classes:
' visibility, id, rename and delete permissions, both delete forms, and an Active flag. License
' validation runs once in the shared constructor, before the type is first used.
Imports System.ComponentModel

Namespace ProjectTree
    ''' <summary>
    ''' This is the abstract base class for a tree node that represents a designed drift.
    ''' </summary>
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class RingSetTreeNode
        Inherits AbstractProjectTreeNode
        Implements IVisibleChangeable
        Implements IRenameable
        Implements IDeleteable

        Shared Sub New()

            LicenseManager.Validate(GetType(RingSetTreeNode))

        End Sub

        Public Overrides ReadOnly Property AllowSelect() As Boolean
            Get
                Return True
            End Get
        End Property
        Public MustOverride Property Visible As Boolean Implements IVisibleChangeable.Visible
        Public MustOverride Property Id() As String Implements IRenameable.Id
        Public MustOverride ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
        Public MustOverride Sub Delete() Implements IDeleteable.Delete
        Public MustOverride Sub Delete(ByVal confirm_delete As Boolean) Implements IDeleteable.Delete
        ''' <summary>
        ''' Declared MustOverride, whereas the other node bases here give AllowDelete a body, so
        ''' each ring set type must decide its own deletion permission.
        ''' </summary>
        Public MustOverride ReadOnly Property AllowDelete() As Boolean Implements IDeleteable.AllowDelete
        ''' <summary>
        ''' Not part of any implemented interface, so callers must hold a RingSetTreeNode reference
        ''' to read or set it.
        ''' </summary>
        Public MustOverride Property Active() As Boolean

    End Class

End Namespace
