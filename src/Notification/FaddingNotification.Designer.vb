Imports ZaltaLor.Common.Components

Namespace Notification
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FaddingNotification
    Inherits FaddingDialogBase


    'Control 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows Form 設計工具所需的
    Private components As System.ComponentModel.IContainer

    Friend WithEvents MessageLabel As Label
    Friend WithEvents IconPictureBox As PictureBox
    Friend WithEvents GradientPanel1 As GradientPanel
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        MessageLabel = New Label()
        IconPictureBox = New PictureBox()
        GradientPanel1 = New GradientPanel(components)
        CType(IconPictureBox, ComponentModel.ISupportInitialize).BeginInit()
        GradientPanel1.SuspendLayout()
        SuspendLayout()
        ' 
        ' MessageLabel
        ' 
        MessageLabel.BackColor = Color.Transparent
        MessageLabel.Dock = DockStyle.Fill
        MessageLabel.Location = New Point(97, 0)
        MessageLabel.Name = "MessageLabel"
        MessageLabel.Size = New Size(297, 76)
        MessageLabel.TabIndex = 0
        MessageLabel.Text = "Message Label"
        MessageLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' IconPictureBox
        ' 
        IconPictureBox.BackColor = Color.Transparent
        IconPictureBox.Dock = DockStyle.Left
        IconPictureBox.Location = New Point(0, 0)
        IconPictureBox.Name = "IconPictureBox"
        IconPictureBox.Size = New Size(97, 76)
        IconPictureBox.TabIndex = 1
        IconPictureBox.TabStop = False
        ' 
        ' GradientPanel1
        ' 
        GradientPanel1.Controls.Add(MessageLabel)
        GradientPanel1.Controls.Add(IconPictureBox)
        GradientPanel1.Dock = DockStyle.Fill
        GradientPanel1.EndColor = Color.FromArgb(CByte(179), CByte(212), CByte(255))
        GradientPanel1.GradientAngle = 90F
        GradientPanel1.Location = New Point(0, 0)
        GradientPanel1.Name = "GradientPanel1"
        GradientPanel1.Size = New Size(394, 76)
        GradientPanel1.StartColor = Color.FromArgb(CByte(227), CByte(239), CByte(255))
        GradientPanel1.TabIndex = 2
        ' 
        ' FaddingNotification
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(394, 76)
        Controls.Add(GradientPanel1)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Name = "FaddingNotification"
        Text = "FaddingNotification"
        CType(IconPictureBox, ComponentModel.ISupportInitialize).EndInit()
        GradientPanel1.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
End Namespace
