' Keeps a list of numbers in base units in _values and shows them in the box as one delimited
' string in display units. Values are converted through Units unless DisplayBaseUnits is set or
' Units is Nothing. SetText renders the text by converting from base units and rounding.
' ValidatingHandler goes the other way: it parses the text, converts to base units, optionally
' passes the list through MinMaxCompare and stores it. OnValidated then redraws the text, so the
' user sees the stored, rounded values; ValueList, not the scalar Value, carries the data.
Imports System.Collections.Generic
Imports System.ComponentModel

Imports ZaltaLor.Common.Math.Units

Namespace Common.BindingComponents
    ''' <summary>
    ''' 'UnitNumericDelimitedTextbox' takes in a numeric delimited string and displays it as a 'NumericDelimitedTextBox'. 
    ''' The 'UnitNumericDelimitedTextbox' handles unit conversion and rounding.
    ''' </summary>
    ''' <remarks></remarks>
    <LicenseProvider(GetType(UULicenseProvider))>
    Public Class UnitNumericDelimitedTextbox
        Inherits NumericDelimitedTextBox
        Implements IUnitDisplay

        Private components As System.ComponentModel.IContainer = Nothing

        ''' <summary>
        ''' Clean up any resources being used.
        ''' </summary>
        ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso (Not components Is Nothing) Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            components = New System.ComponentModel.Container()
        End Sub

        ''' <summary>
        ''' When True, both conversion helpers return their input list unchanged, so displayed and
        ''' stored numbers are the same.
        ''' </summary>
        Public Property DisplayBaseUnits As Boolean = False Implements IUnitDisplay.DisplayBaseUnits

        Public Property Units As UnitConverter Implements IUnitDisplay.Units

        ''' <summary>
        ''' Deprecated, please use "NumericDelimitedTextBox.ValueList" instead.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Overrides Property Value As Double Implements IUnitDisplay.Value
            Get
                ' Reading always yields NaN and assignments are ignored, so data moves only
                ' through ValueList.
                Return Double.NaN
            End Get
            Set(value As Double)
                ' Deprecated
            End Set
        End Property
        ''' <summary>
        ''' Update the units of the measurement on required.
        ''' </summary>
        ''' <param name="is_baseunit">Base Units to use.</param>
        ''' <remarks></remarks>
        Public Sub UpdateUnits(ByVal is_baseunit As Boolean) Implements IUnitDisplay.UpdateUnits
            ' If the requested mode already holds, the method returns without redrawing.
            Dim is_same_units As Boolean = is_baseunit = DisplayBaseUnits
            If is_same_units Then Return
            DisplayBaseUnits = is_baseunit
            ' Only the rendering changes: the stored base values in _values are re-shown in the
            ' new unit mode.
            SetText()
        End Sub

        ''' <summary>
        ''' Gives display-unit values without rounding; in base mode or with no Units it returns the
        ''' ValueList instance itself, not a copy.
        ''' </summary>
        Public Function ConvertedValues() As List(Of Double)
            Return ConvertValuesFromBase(ValueList)
        End Function

        ''' <summary>
        ''' Builds a new list by mapping each base value through Units.ConvertFromBase, keeping
        ''' order and count.
        ''' </summary>
        Private Function ConvertValuesFromBase(values As List(Of Double)) As List(Of Double)
            If IsNothing(Units) Then Return values
            If DisplayBaseUnits Then Return values
            Dim converted_values As New List(Of Double)
            For Each value_item In values
                Dim converted_value = Units.ConvertFromBase(value_item)
                converted_values.Add(converted_value)
            Next
            Return converted_values
        End Function

        ''' <summary>
        ''' Inverse of ConvertValuesFromBase, used on parsed text so that what gets stored is in
        ''' base units.
        ''' </summary>
        Private Function ConvertValuesToBase(values As List(Of Double)) As List(Of Double)
            If IsNothing(Units) Then Return values
            If DisplayBaseUnits Then Return values
            Dim converted_values As New List(Of Double)
            For Each value_item In values
                Dim converted_value = Units.ConvertToBase(value_item)
                converted_values.Add(converted_value)
            Next
            Return converted_values
        End Function

        ''' <summary>
        ''' Unlike SetText, this writes converted values without rounding them.
        ''' </summary>
        Private Sub RefreshText(sender As Object, e As EventArgs)
            Dim new_text =
                ToDelimitedString(ConvertValuesFromBase(_values))
            Text = new_text
        End Sub

        Protected Overrides Sub ValidatingHandler(sender As Object, e As CancelEventArgs)
            ' Rejected text restores the box and sets e.Cancel so focus stays on the control.
            If ValidatingEventHandler.CancelValidatingEvent(Text) Then
                ResetTextBox()
                e.Cancel = True
                Return
            End If

            ' Validation only before text change.
            Dim new_text = Text
            ' These parsed numbers are in display units despite the name; the next line converts
            ' them to base units.
            Dim values_base = FromDelimitedString(new_text)
            Dim values = ConvertValuesToBase(values_base)

            Dim converted_values = values
            ' _values changes only when at least one value remains (after MinMaxCompare, if set);
            ' otherwise the previously stored base values are kept.
            If Not IsNothing(MinMaxCompare) Then converted_values = MinMaxCompare.Compare(values)
            If Not IsNothing(converted_values) AndAlso converted_values.Count > 0 Then
                _values = converted_values
            End If
        End Sub

        Protected Overrides Sub OnValidated(e As System.EventArgs)
            ' Runs SetText only when IsValidationByEnterForced is False, replacing the typed text
            ' with the rounded rendering of the stored values.
            Dim use_enter_force = Not IsValidationByEnterForced
            If use_enter_force Then SetText()
            MyBase.OnValidated(e)
        End Sub

        Private _values As List(Of Double)
        Public Overrides Property ValueList As List(Of Double)
            Get
                Return _values
            End Get
            Set(value As List(Of Double))
                ' The check is by reference, so changing the same list in place and assigning it
                ' again does not redraw the text.
                If _values Is value Then Return
                _values = value
                SetText()
            End Set
        End Property

        Public ReadOnly Property RoundedValues As List(Of Double)
            Get
                ' Rounding is applied to the base-unit values, not to the display-unit values
                ' shown in the box.
                Return Round(_values)
            End Get
        End Property

        Protected Overrides Sub SetText()
            Dim values_to_view As List(Of Double)
            ' A null store is replaced by an empty list, so ValueList is non-null after any
            ' render.
            If _values Is Nothing Then _values = New List(Of Double)
            values_to_view = ConvertValuesFromBase(_values)
            ' Example: with _values {0.0254, 0.0508} and a converter whose ConvertFromBase
            ' multiplies by 1000, the view list is {25.4, 50.8}, which is rounded and joined by
            ' ToDelimitedString.
            Text = ToDelimitedString(Round(values_to_view))
        End Sub

        Shared Sub New()
            ' Runs once per type before first use; LicenseManager.Validate throws a
            ' LicenseException if no valid license is granted.
            LicenseManager.Validate(GetType(UnitNumericDelimitedTextbox))
        End Sub
    End Class
End Namespace
