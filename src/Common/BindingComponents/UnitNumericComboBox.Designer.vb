Namespace Common.BindingComponents
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UnitNumericComboBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Friend WithEvents unitLabel As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.unitLabel = New System.Windows.Forms.Label()
        Me.NumericCombo = New ZaltaLor.Common.BindingComponents.NumericComboBox(Me.components)
        Me.SuspendLayout()
        '
        'unitLabel
        '
        Me.unitLabel.AutoSize = True
        Me.unitLabel.Location = New System.Drawing.Point(175, 3)
        Me.unitLabel.Name = "unitLabel"
        Me.unitLabel.Size = New System.Drawing.Size(26, 13)
        Me.unitLabel.TabIndex = 1
        Me.unitLabel.Text = "unit"
        '
        'NumericCombo
        '
        Me.NumericCombo.DisplayBaseUnits = True
        Me.NumericCombo.DisplayMember = Nothing
        Me.NumericCombo.FormattingEnabled = True
        Me.NumericCombo.Location = New System.Drawing.Point(0, 0)
        Me.NumericCombo.MaximumValue = 1.7976931348623157E+308R
        Me.NumericCombo.MinimumValue = -1.7976931348623157E+308R
        Me.NumericCombo.Name = "NumericCombo"
        Me.NumericCombo.RoundingOptions = ZaltaLor.Common.Math.Rounding.RoundingOptions.RoundNearest
        Me.NumericCombo.RoundToNearest = 0.01R
        Me.NumericCombo.Size = New System.Drawing.Size(169, 21)
        Me.NumericCombo.TabIndex = 0
        Me.NumericCombo.Text = "0"
        Me.NumericCombo.Units = Nothing
        Me.NumericCombo.Value = 0.0R
        Me.NumericCombo.ValueMember = Nothing
        '
        'UnitNumericComboBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.NumericCombo)
        Me.Controls.Add(Me.unitLabel)
        Me.Name = "UnitNumericComboBox"
        Me.Size = New System.Drawing.Size(213, 26)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NumericCombo As NumericComboBox
End Class
End Namespace
