' Pairs a numeric combo box with a label that names the unit of the shown value, passing most
' properties straight through to the inner NumericCombo. Setting Units or DisplayBaseUnits, or
' calling UpdateUnits, refreshes the combo's conversion first and then the label, so the label
' reads the converter's current base or target unit. Resizing gives the label a fixed share of the
' width, scaled for screen DPI, and the combo box takes the rest. The file also holds a
' BindingList that sorts in place with change notifications held back, then tells bound controls
' to reload once.
Imports ZaltaLor.Common.Math.Units
Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Rounding
Imports System.Runtime.CompilerServices

Namespace Common.BindingComponents
''' <summary>
''' This is a numeric combination box with unit capabilities,
''' the unit label shows the base or target unit of the unit converter.
''' </summary>
<LicenseProvider(GetType(j.gg))>
Partial Public Class UnitNumericComboBox
    Implements IUnitDisplay, INotifyPropertyChanged

    Shared Sub New()
        ' Runs once, before the type is first used; a failed license check throws here and the
        ' type cannot be created.
        LicenseManager.Validate(GetType(UnitNumericComboBox))
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private _labelWidth As Integer
    Public Property LabelWidth As Integer
        Get
            Return _labelWidth
        End Get
        Set(value As Integer)
            _labelWidth = value
            ' The label's share of the width changes with this value, so the layout is recomputed
            ' at once.
            UpdateLayout()
        End Set
    End Property
    Public Property DefaultUnit As String
        Get
            Return unitLabel.Text
        End Get
        Set(value As String)
            ' Writes the label directly; a later change of Units or DisplayBaseUnits replaces this
            ' text when a converter is set.
            unitLabel.Text = value
        End Set
    End Property

    Public Property MaximumValue As Double
        Get
            Return NumericCombo.MaximumValue
        End Get
        Set(value As Double)
            NumericCombo.MaximumValue = value
        End Set
    End Property
    Public Property MinimumValue As Double
        Get
            Return NumericCombo.MinimumValue
        End Get
        Set(value As Double)
            NumericCombo.MinimumValue = value
        End Set
    End Property
    Public Property RoundToNearest As Double
        Get
            Return NumericCombo.RoundToNearest
        End Get
        Set(value As Double)
            NumericCombo.RoundToNearest = value
        End Set
    End Property
    Public Property RoundingOptions As RoundingOptions
        Get
            Return NumericCombo.RoundingOptions
        End Get
        Set(value As RoundingOptions)
            NumericCombo.RoundingOptions = value
        End Set
    End Property
    'set to true if we are displaying the base units, false if displaying target units
    Public Property DisplayBaseUnits As Boolean Implements IUnitDisplay.DisplayBaseUnits
        Get
            Return NumericCombo.DisplayBaseUnits
        End Get
        Set(value As Boolean)
            ' The flag is stored before UpdateUnits runs, so the combo converts with the new mode
            ' and the label then picks the matching unit name.
            NumericCombo.DisplayBaseUnits = value
            NumericCombo.UpdateUnits(value)
            UpdateUnitLabelText()
        End Set
    End Property
    'the live unit converter
    Public Property Units As UnitConverter Implements IUnitDisplay.Units
        Get
            Return NumericCombo.Units
        End Get
        Set(value As UnitConverter)
            NumericCombo.Units = value
            ' Reuses the current display mode, which the combo itself holds, so the new converter
            ' shows values in the same base or target unit.
            NumericCombo.UpdateUnits(DisplayBaseUnits)
            UpdateUnitLabelText()
        End Set
    End Property
    Public Property Editable As Boolean
        Get
            Return NumericCombo.DropDownStyle = ComboBoxStyle.DropDown
        End Get
        Set(value As Boolean)
            If value Then
                ' DropDown lets the user type any number, while DropDownList limits input to the
                ' entries in Items.
                NumericCombo.DropDownStyle = ComboBoxStyle.DropDown
            Else
                NumericCombo.DropDownStyle = ComboBoxStyle.DropDownList
            End If
        End Set
    End Property
    Public ReadOnly Property Items As NumericComboBox.DoubleCollection
        Get
            Return NumericCombo.Items
        End Get
    End Property
    Public Property Value As Double Implements IUnitDisplay.Value
        Get
            Return NumericCombo.Value
        End Get
        Set(value As Double)
            NumericCombo.Value = value
        End Set
    End Property
    Private Sub UpdateUnitLabelText()
        Dim unitsPresent = Units IsNot Nothing
        If unitsPresent Then
            If DisplayBaseUnits Then
                unitLabel.Text = Units.BaseUnit
            Else
                unitLabel.Text = Units.TargetUnit
            End If
        Else
            ' DefaultUnit reads the label's own text, so without a converter the label keeps
            ' whatever text it already has.
            unitLabel.Text = DefaultUnit
        End If
    End Sub
    Public Sub UpdateUnits(is_baseunit As Boolean) Implements IUnitDisplay.UpdateUnits
        NumericCombo.UpdateUnits(is_baseunit)
        UpdateUnitLabelText()
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub Unit_ComboChanged(sender As Object, e As EventArgs) Handles NumericCombo.ValueMemberChanged, NumericCombo.SelectedIndexChanged
        ' Both events report the name Value. SelectedIndexChanged comes after NumericCombo has stored the
        ' selected value, so listeners read the new one.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Value)))
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        UpdateLayout()
    End Sub


    Private Sub UpdateLayout()
        Dim graphics = CreateGraphics()
        ' Scales from the 96 DPI baseline: at 144 DPI the factor is 1.5, so a LabelWidth of 40
        ' becomes 60 pixels.
        Dim dpiAdjust = graphics.DpiX / 96.0F
        graphics.Dispose()
        Dim scaledLabelWidth = CInt(LabelWidth * dpiAdjust)

        ' With Width 200 and a scaled label width of 60, the combo is 140 wide and the label
        ' starts at x = 140.
        Me.NumericCombo.Width = Width - scaledLabelWidth
        ' Integer division centres the label vertically against the combo's height, rounding down.
        Me.unitLabel.Location = New Point(NumericCombo.Width, (NumericCombo.Height - unitLabel.Height) \ 2)

        With Me
            ' The control's height follows the combo's, so the control cannot be made taller than
            ' its combo.
            .Height = NumericCombo.Height
        End With
    End Sub

    
End Class

<LicenseProvider(GetType(j.gg))>
Public Class SortableBindingList(Of T)
    Inherits BindingList(Of T)

    Shared Sub New()
        ' Static constructors run once per closed generic type, so each T is checked on its first
        ' use.
        LicenseManager.Validate(GetType(SortableBindingList(Of T)))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(list As IList(Of T))
        MyBase.New(list)
    End Sub

    Public Sub Sort(p_Comparison As Comparison(Of T))
        Dim saveRaiseListChangedEvents As Boolean = Me.RaiseListChangedEvents
        ' Suspends ListChanged so writing items back one by one does not notify bound controls for
        ' every index.
        Me.RaiseListChangedEvents = False
        Try
            ' The wrapped list is a List(Of T) when the parameterless constructor created it,
            ' while the IList constructor wraps the caller's list as is,
            ' so sorting reorders that list too.
            Dim items As List(Of T) = TryCast(Me.Items, List(Of T))
            If p_Comparison IsNot Nothing Then
                If items IsNot Nothing Then
                    items.Sort(p_Comparison)
                Else
                    ' Sorts a copy and writes it back by index, so the wrapped list keeps its own
                    ' type and count.
                    Dim sorted As New List(Of T)(Me.Items)
                    sorted.Sort(p_Comparison)
                    For i As Integer = 0 To sorted.Count - 1
                        Me.Items(i) = sorted(i)
                    Next
                End If
            End If
        Finally
            ' In Finally so the earlier setting returns even when the comparison throws.
            Me.RaiseListChangedEvents = saveRaiseListChangedEvents
        End Try
        ' Raises a single Reset notification, even when no comparison was given, so bound controls
        ' redraw the whole list once.
        Me.ResetBindings()
    End Sub
End Class
End Namespace
