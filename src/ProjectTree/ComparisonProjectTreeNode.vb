' Plain grouping entry whose label is fixed at construction, which can never be selected and never
' reports a status.
Imports DevComponents.DotNetBar
Imports System.ComponentModel

Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public Class ComparisonProjectTreeNode
        Inherits AbstractProjectTreeNode

        Private _Text As String

        ''' <summary>
        ''' The text is stored exactly as given and cannot change afterwards, since Text has no
        ''' setter. A null text gives a null label.
        ''' </summary>
        Public Sub New(ByVal text As String)
            _Text = text
        End Sub

        Public Overrides ReadOnly Property Status() As AbstractProjectTreeNode.StatusTypes
            Get
                Return StatusTypes.NoStatus
            End Get
        End Property

        Public Overrides ReadOnly Property Text() As String
            Get
                Return _Text
            End Get
        End Property

        Public Overrides ReadOnly Property AllowSelect As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' One-time license check before first use. If it fails, no node of this type can be
        ''' constructed.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(ComparisonProjectTreeNode))
        End Sub
    End Class
End Namespace
