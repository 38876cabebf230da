Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Common.BindingComponents
Partial Public Class CheckedGroupBox
    Inherits GroupBox

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TitleCheckBox = New System.Windows.Forms.CheckBox()
        Me.components.Add(Me.TitleCheckBox)
        Me.TitleCheckBox.AutoSize = True
        Me.TitleCheckBox.Location = New System.Drawing.Point(10, 0)
        Me.TitleCheckBox.Name = "TitleCheckBox"
        Me.TitleCheckBox.Size = New System.Drawing.Size(101, 21)
        Me.TitleCheckBox.TabIndex = 0
        Me.TitleCheckBox.UseVisualStyleBackColor = True
        Me.TitleCheckBox.Checked = True

        Me.Controls.Add(Me.TitleCheckBox)
        Me.Location = New System.Drawing.Point(21, 64)
        Me.Name = "CheckedGroupBox"
        Me.Size = New System.Drawing.Size(200, 100)
        Me.TabIndex = 1
        Me.TabStop = False
        Me.Text = String.Empty
    End Sub

    Private WithEvents TitleCheckBox As CheckBox
End Class
End Namespace
