' Concrete node grouping rings, whose label counts its children and whose enabled state follows
' its parent. Status is always NoStatus, and the license is checked once when the type is first
' used.
Imports System.ComponentModel
Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public Class RingCollectionTreeNode
        Inherits AbstractProjectTreeNode

        Shared Sub New()

            LicenseManager.Validate(GetType(RingCollectionTreeNode))

        End Sub

        Public Overrides ReadOnly Property Status() As AbstractProjectTreeNode.StatusTypes
            Get
                Return AbstractProjectTreeNode.StatusTypes.NoStatus
            End Get
        End Property
        Public Overrides ReadOnly Property Text() As String
            Get
                ' Built on each read from ChildCount, so the label follows additions and removals;
                ' three children give "3 Rings", and one gives "1 Rings".
                Return Me.ChildCount.ToString() & " Rings"
            End Get

        End Property
        ''' <summary>
        ''' Inherits enabled state from the parent node; disabled when
        '''  this ring collection has no parent.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                ' The parent is asked on every read, so a change higher up applies here without
                ' this node storing any state.
                If (Me.Parent Is Nothing) Then

                    Return False

                Else

                    Return Me.Parent.Enabled

                End If

            End Get
        End Property

    End Class
End Namespace
