' Abstract base for report nodes, which are selectable, always deletable and report no status.
' Derived classes supply the id, rename permission and both delete actions. The license check in
' the shared constructor runs once, before the type is first used.
Imports System.ComponentModel
Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class ReportTreeNode
        Inherits AbstractProjectTreeNode
        Implements IRenameable
        Implements IDeleteable

        Shared Sub New()

            LicenseManager.Validate(GetType(ReportTreeNode))

        End Sub

        Public Overrides ReadOnly Property AllowSelect() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Fixed at NoStatus, so no report node carries a status of its own.
        ''' </summary>
        Public Overrides ReadOnly Property Status() As AbstractProjectTreeNode.StatusTypes
            Get
                Return AbstractProjectTreeNode.StatusTypes.NoStatus
            End Get
        End Property
        Public MustOverride ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
        ''' <summary>
        ''' Not Overridable; every report node allows deletion, leaving derived classes to decide
        ''' only what the two Delete overloads do.
        ''' </summary>
        Public ReadOnly Property AllowDelete() As Boolean Implements IDeleteable.AllowDelete
            Get
                Return True
            End Get
        End Property

        Public MustOverride Property Id() As String Implements IRenameable.Id
        Public MustOverride Sub Delete() Implements IDeleteable.Delete
        Public MustOverride Sub Delete(ByVal confirm_delete As Boolean) Implements IDeleteable.Delete
    End Class
End Namespace
