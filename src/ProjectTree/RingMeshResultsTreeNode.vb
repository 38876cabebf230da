' Abstract base for nodes holding ring mesh results. These nodes are always selectable and always
' allow transparency, while derived classes supply the color and visibility. The class implements
' no rename or delete contract, and its license is validated once in the shared constructor.
Imports System.ComponentModel

Namespace ProjectTree
    ''' <summary>
    ''' For ring mesh results node. Supports transparency.
    ''' </summary>
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public MustInherit Class RingMeshResultsTreeNode
        Inherits AbstractProjectTreeNode
        Implements IVisibleChangeable
        Implements IColorizable

        Shared Sub New()

            LicenseManager.Validate(GetType(RingMeshResultsTreeNode))

        End Sub

        Public MustOverride Property Color As System.Drawing.Color Implements IColorizable.Color
        Public Overrides ReadOnly Property AllowSelect() As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Not Overridable, so transparency is offered for every derived results node.
        ''' </summary>
        Public ReadOnly Property AllowTransparent As Boolean Implements IColorizable.AllowTransparent
            Get
                Return True
            End Get
        End Property
        Public MustOverride Property Visible As Boolean Implements IVisibleChangeable.Visible
    End Class

End Namespace
