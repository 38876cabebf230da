' Tree entry wrapping a drill rig. The generic base builds the label from the prefix and the rig's
' ID, and this class makes enablement follow the parent node, so a disabled parent also makes the
' rig unselectable.
Imports DevComponents.DotNetBar
Imports System.ComponentModel

Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
    Public Class DrillRigTreeNode
        Inherits GenericProjectTreeNode(Of Common.Core.DrillRig)

        Public Sub New(prefix As String, drill_rig As Common.Core.DrillRig)
            ' Always passes True for allowSelect, but the AllowSelect override below ignores that
            ' stored flag and returns Enabled instead.
            MyBase.New(prefix, drill_rig, True)

        End Sub

        ''' <summary>
        ''' Bypasses the base's setEnabled flag. A node without a parent is enabled; otherwise it
        ''' takes the parent's value, which may itself come from further up.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                If Me.Parent Is Nothing Then
                    Return True
                Else
                    Return Me.Parent.Enabled
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property AllowSelect As Boolean
            Get
                Return Me.Enabled
            End Get
        End Property

        Public ReadOnly Property DrillRig As Common.Core.DrillRig
            Get
                Return Me.BlastObject
            End Get
        End Property

        Shared Sub New()
            LicenseManager.Validate(GetType(DrillRigTreeNode))
        End Sub
    End Class
End Namespace
