Imports System.ComponentModel
Imports System.Windows.Forms.Design.Behavior

Namespace Common.BindingComponents
<System.ComponentModel.LicenseProvider(GetType(ClsLicenser))>
Public Class AngleDisplayTextboxDesigner
    Inherits System.Windows.Forms.Design.ControlDesigner

#Region "Constructor"

    Shared Sub New()
        LicenseManager.Validate(GetType(AngleDisplayTextboxDesigner))
    End Sub

#End Region

#Region "SelectionSnapping"
    Public Overrides ReadOnly Property SnapLines As System.Collections.IList
        Get
            Dim lines As IList = MyBase.SnapLines
            Dim cst As AngleDisplayTextbox = DirectCast(Control, AngleDisplayTextbox)
            If cst IsNot Nothing AndAlso cst.StromaTextbox IsNot Nothing Then
                lines.Add(New SnapLine(SnapLineType.Left, cst.StromaTextbox.Left, SnapLinePriority.Medium))
                lines.Add(New SnapLine(SnapLineType.Right, cst.StromaTextbox.Right, SnapLinePriority.Medium))
                lines.Add(New SnapLine(SnapLineType.Top, cst.StromaTextbox.Top, SnapLinePriority.Medium))
                lines.Add(New SnapLine(SnapLineType.Baseline, cst.StromaTextbox.Bottom - 5, SnapLinePriority.Medium))
            End If
            Return lines
        End Get
    End Property
#End Region

    Public Overrides ReadOnly Property SelectionRules As System.Windows.Forms.Design.SelectionRules
        Get
            Dim _ComboBox As AngleDisplayTextbox = Me.Control
            Return MyBase.SelectionRules And Not Windows.Forms.Design.SelectionRules.BottomSizeable And Not Windows.Forms.Design.SelectionRules.TopSizeable
        End Get
    End Property
End Class
End Namespace
