' Holds one number in base units in _value and shows it rounded in display units. The Value setter
' updates both the text and last_value, which is the number the text actually shows.
' ValidatingHandler parses typed text, converts it to base units, clamps it through MinMaxCompare
' and stores it through Value. RoundedValueChanged is raised only when the shown number differs
' from before. UpdateUnits switches the display mode and redraws from _value without changing it.
Imports System.ComponentModel

Imports ZaltaLor.Common.Math.Units

Namespace Common.BindingComponents
    ''' <summary>
    ''' 'UnitNumericTextbox' takes in a numeric value and displays it as a 'NumericTextbox'. 
    ''' The 'UnitNumericTextbox' handles unit conversion and rounding.
    ''' </summary>
    ''' <remarks></remarks>
    <LicenseProvider(GetType(UULicenseProvider))>
    Public Class UnitNumericTextbox
        Inherits NumericTextBox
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

        Public Property DisplayBaseUnits As Boolean = False Implements IUnitDisplay.DisplayBaseUnits

        Public Property Units As UnitConverter Implements IUnitDisplay.Units

        Private _value As Double
        Public Overrides Property Value As Double Implements IUnitDisplay.Value
            Get
                Return _value
            End Get
            Set(value As Double)
                _value = value
                ' NaN clears both the text and last_value instead of rendering a number.
                If Double.IsNaN(value) Then
                    Text = String.Empty
                    last_value = Double.NaN
                Else
                    ' last_value is parsed back from the rounded text, so later comparisons use
                    ' what the user sees, not the raw stored double.
                    Text = Round(ConvertFromBase(value))
                    Double.TryParse(Text, last_value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Update the units of the measurement on required.
        ''' </summary>
        ''' <param name="is_baseunit">Base Units to use.</param>
        ''' <remarks></remarks>
        Public Sub UpdateUnits(ByVal is_baseunit As Boolean) Implements IUnitDisplay.UpdateUnits
            Dim is_same_units As Boolean = is_baseunit = DisplayBaseUnits
            If is_same_units Then Return
            DisplayBaseUnits = is_baseunit
            ' In base mode _value is shown as is; otherwise it is converted before rounding.
            If is_baseunit Then
                Text = Round(_value)
            Else
                Text = Round(ConvertFromBase(_value))
            End If
            ' last_value is resynced to the new text; no RoundedValueChanged is raised for a unit
            ' switch alone.
            Double.TryParse(Text, last_value)
        End Sub

        Private Function ConvertToBase(number As Double) As Double
            ' Pass-through in base mode or with no converter, mirroring ConvertFromBase.
            If DisplayBaseUnits Then Return number
            If IsNothing(Units) Then Return number
            Dim temp_value = Units.ConvertToBase(number)
            Return temp_value
        End Function

        Private Function ConvertFromBase(number As Double) As Double
            If DisplayBaseUnits Then Return number
            If IsNothing(Units) Then Return number
            Dim temp_value = Units.ConvertFromBase(number)
            Return temp_value
        End Function

        Protected Overrides Sub ValidatingHandler(sender As Object, e As CancelEventArgs)
            Dim typed_value As Double
            ' typed_value stays 0 when parsing fails; is_number records whether it succeeded.
            Dim is_number = Double.TryParse(Text, typed_value)
            ' Parsed infinity or NaN is treated like text the validator rejects: the box is reset
            ' and focus kept.
            If ValidatingEventHandler.CancelValidatingEvent(Text) OrElse Double.IsInfinity(typed_value) OrElse Double.IsNaN(typed_value) Then
                ResetTextBox()
                e.Cancel = True
                Return
            End If
            ' Unparseable text that the validator accepts leaves Value unchanged.
            If Not is_number Then Return

            ' The typed number is in display units, so it is converted to base units before the
            ' range compare and storage.
            Dim value_base = ConvertToBase(typed_value)
            If Not IsNothing(MinMaxCompare) Then value_base = MinMaxCompare.Compare(value_base)
            ' The shown number is captured before the Value setter overwrites last_value, so the
            ' two can be compared.
            Dim previous_value = last_value
            Value = value_base
            ' Example: if Round gives two decimals and the box shows 3.14, typing 3.1401 renders
            ' 3.14 again, so no event fires; typing 3.2 renders 3.2 and raises it.
            If last_value <> previous_value Then RaiseEvent RoundedValueChanged(Me, EventArgs.Empty)
        End Sub

        Public Event RoundedValueChanged(sender As Object, e As EventArgs)

        ''' <summary>
        ''' The rounded display-unit number parsed from Text, or NaN when the box is empty.
        ''' </summary>
        Private last_value As Double

        Shared Sub New()
            ' Checked once per type before first use; an invalid license throws a
            ' LicenseException.
            LicenseManager.Validate(GetType(UnitNumericTextbox))
        End Sub
    End Class
End Namespace
