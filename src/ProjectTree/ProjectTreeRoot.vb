' Top node of the project tree. It shows the text passed to its constructor, reports no status,
' and relays content-change notifications through its TreeNodeContentsChanged event. The license
' is validated once in the shared constructor, before the first instance is built.
Imports System.ComponentModel
Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public Class ProjectTreeRoot
        Inherits AbstractProjectTreeNode

        Public Event TreeNodeContentsChanged(ByVal sender As AbstractProjectTreeNode)
        Private m_text As String

        Public Sub New(ByVal text As String)
            m_text = text
        End Sub

        Shared Sub New()

            LicenseManager.Validate(GetType(ProjectTreeRoot))

        End Sub

        Public Overrides ReadOnly Property Status() As AbstractProjectTreeNode.StatusTypes
            Get
                Return AbstractProjectTreeNode.StatusTypes.NoStatus
            End Get
        End Property
        ''' <summary>
        ''' Friend, so only code in the same assembly can raise the event; listeners receive
        ''' whichever node is passed as sender, and with no handlers attached RaiseEvent does
        ''' nothing.
        ''' </summary>
        Friend Sub _TreeNodeContentsChangedEvent(ByVal sender As AbstractProjectTreeNode)

            RaiseEvent TreeNodeContentsChanged(sender)

        End Sub
        Public Overrides ReadOnly Property Text() As String
            Get
                Return m_text
            End Get

        End Property
    End Class

End Namespace
