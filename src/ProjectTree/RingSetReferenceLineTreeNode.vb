' Abstract base for the reference-line nodes of a ring set, combining visibility, renaming and
' color. Derived classes supply the color, id, rename permission and visibility. Selection is
' always allowed, transparency never is, and no delete contract is implemented.
Imports System.ComponentModel

Namespace ProjectTree
    ''' <summary>
    ''' Supports changing the id with F2 (id and text must be the same).
    ''' </summary>
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class RingSetReferenceLineTreeNode
        Inherits AbstractProjectTreeNode
        Implements IVisibleChangeable
        Implements IRenameable
        Implements IColorizable

        Shared Sub New()

            LicenseManager.Validate(GetType(RingSetReferenceLineTreeNode))

        End Sub

        Public MustOverride Property Color As System.Drawing.Color Implements IColorizable.Color
        ''' <summary>
        ''' Text is not overridden here, so keeping it equal to Id, as the summary requires, is up
        ''' to each derived class.
        ''' </summary>
        Public MustOverride Property Id() As String Implements IRenameable.Id
        Public Overrides ReadOnly Property AllowSelect() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns False, unlike the mesh, plane-group and ring-mesh-results bases in this
        ''' namespace, which return True.
        ''' </summary>
        Public ReadOnly Property AllowTransparent As Boolean Implements IColorizable.AllowTransparent
            Get
                Return False
            End Get
        End Property
        Public MustOverride ReadOnly Property AllowRename() As Boolean Implements IRenameable.AllowRename
        Public MustOverride Property Visible As Boolean Implements IVisibleChangeable.Visible

    End Class

End Namespace
