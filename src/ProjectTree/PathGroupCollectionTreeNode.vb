' Abstract collection entry for a group of paths. It follows the mesh group's rename, colour and
' delete contract but has no mesh classification or transparency setter, and it reports
' transparency as not allowed. Subclasses supply Id, Color and both Delete overloads.
Imports DevComponents.DotNetBar
Imports System.ComponentModel

Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class PathGroupCollectionTreeNode
        Inherits CollectionTreeNode
        Implements IRenameable
        Implements IColorizable
        Implements IDeleteable

        Public Sub New(ByVal name As String)
            MyBase.New(name)

        End Sub

        Public Overrides ReadOnly Property AllowSelect As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Not Overridable, so every path group reports that it can be renamed.
        ''' </summary>
        Public ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
            Get
                Return True
            End Get
        End Property

        Public MustOverride Property Id As String Implements IRenameable.Id

        ''' <summary>
        ''' This is the one permission that differs from the mesh group, which returns True here.
        ''' </summary>
        Public ReadOnly Property AllowTransparent As Boolean Implements IColorizable.AllowTransparent
            Get
                Return False
            End Get
        End Property

        Public MustOverride Property Color As System.Drawing.Color Implements IColorizable.Color

        Public ReadOnly Property AllowDelete As Boolean Implements IDeleteable.AllowDelete
            Get
                Return True
            End Get
        End Property

        Public MustOverride Sub Delete() Implements IDeleteable.Delete

        Public MustOverride Sub Delete(confirm_delete As Boolean) Implements IDeleteable.Delete

        ''' <summary>
        ''' Runs once before the first path group is created and throws if the license provider
        ''' grants no valid license.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(PathGroupCollectionTreeNode))
        End Sub
    End Class
End Namespace
