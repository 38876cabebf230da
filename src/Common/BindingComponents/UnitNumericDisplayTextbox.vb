Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Units

Namespace Common.BindingComponents
    ''' <summary>
    ''' A unit box with a label after it that names the unit shown (base or target unit of Units).
    ''' Text, Value and the unit settings are those of the inner box.
    ''' </summary>
    Public MustInherit Class UnitNumericDisplayBox(Of TBox As {TextBox, IUnitDisplay, New})
        Inherits UserControl
        Implements IUnitDisplay

        ''' <summary>
        ''' The label is added after the box, so WinForms docks it first at the right edge and this
        ''' Fill box takes whatever width the label leaves.
        ''' </summary>
        Public ReadOnly Property NumericTextBox As New TBox With {.Dock = DockStyle.Fill}
        Public ReadOnly Property UnitLabel As New Label With {.Dock = DockStyle.Right, .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}

        Protected Sub New()
            Controls.Add(NumericTextBox)
            Controls.Add(UnitLabel)
            ' The control is made as tall as the inner box, so the pair shows as one text line.
            Height = NumericTextBox.Height
        End Sub

        ''' <summary>
        ''' Browsable and serialized so the designer shows and saves Text; the value lives only in
        ''' the inner box.
        ''' </summary>
        <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
        Public Overrides Property Text As String
            Get
                Return NumericTextBox.Text
            End Get
            Set(value As String)
                NumericTextBox.Text = value
            End Set
        End Property

        Public Property Value As Double Implements IUnitDisplay.Value
            Get
                Return NumericTextBox.Value
            End Get
            Set(value As Double)
                NumericTextBox.Value = value
            End Set
        End Property

        Public Property Units As UnitConverter Implements IUnitDisplay.Units
            Get
                Return NumericTextBox.Units
            End Get
            Set(value As UnitConverter)
                ' The label is refreshed whenever the converter changes; Nothing empties it.
                NumericTextBox.Units = value
                ShowUnitName()
            End Set
        End Property

        Public Property DisplayBaseUnits As Boolean Implements IBaseOrTargetUnit.DisplayBaseUnits
            Get
                Return NumericTextBox.DisplayBaseUnits
            End Get
            Set(value As Boolean)
                ' The setter goes through UpdateUnits so the label follows, while the getter reads
                ' the inner box's state.
                UpdateUnits(value)
            End Set
        End Property

        Public Sub UpdateUnits(display_base_units As Boolean) Implements IUnitDisplay.UpdateUnits
            ' The inner box switches first, so ShowUnitName reads the updated DisplayBaseUnits.
            NumericTextBox.UpdateUnits(display_base_units)
            ShowUnitName()
        End Sub

        Private Sub ShowUnitName()
            If Units Is Nothing Then
                UnitLabel.Text = String.Empty
            Else
                ' Base display shows BaseUnit, otherwise TargetUnit, matching what the inner box
                ' converts to.
                UnitLabel.Text = If(DisplayBaseUnits, Units.BaseUnit, Units.TargetUnit)
            End If
        End Sub
    End Class

    <Designer(GetType(UnitNumericDisplayTextboxDesigner))>
    Public Class UnitNumericDisplayTextbox
        Inherits UnitNumericDisplayBox(Of UnitNumericTextbox)
    End Class
End Namespace
