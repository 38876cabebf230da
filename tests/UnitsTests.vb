Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports ZaltaLor.Common.BindingComponents
Imports ZaltaLor.Common.Classes
Imports ZaltaLor.Common.Databinding
Imports ZaltaLor.Common.EqualityComparers
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Common.Names
Imports ZaltaLor.Common.ObjectStyles

''' <summary>
''' Same xUnit collection as the other classes, so these tests run serially with them.
''' </summary>
<Collection("Licensed")>
Public Class UnitsTests

  ''' <summary>Raises a control's own Validating handling and tells whether it cancelled.</summary>
  Private Shared Function Validate(control As Control) As Boolean
    Dim e As New CancelEventArgs()
    ' Calls the protected OnValidating by reflection. Invoke dispatches to the control's override,
    ' so its validation runs without a form or a focus change.
    GetType(Control).GetMethod("OnValidating", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {e})
    Return e.Cancel
  End Function

  ''' <summary>Sends a key to a control's own key handling and tells whether it was refused.</summary>
  Private Shared Function Press(control As Control, c As Char) As Boolean
    Dim e As New KeyPressEventArgs(c)
    ' Handled set to True means the control refused the key.
    GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {e})
    Return e.Handled
  End Function

  ''' <summary>
  ''' Bindable test model that raises PropertyChanged on every set, even with an unchanged value.
  ''' HasChild is read-only and raises no event of its own. Child allows nested graphs and cycles.
  ''' </summary>
  Private Class Model
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _name As String
    Private _child As Model
    Private _burden As Double
    Public Property Name As String
      Get
        Return _name
      End Get
      Set(value As String)
        _name = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
      End Set
    End Property
    Public Property Burden As Double
      Get
        Return _burden
      End Get
      Set(value As Double)
        _burden = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Burden"))
      End Set
    End Property
    Public Property Child As Model
      Get
        Return _child
      End Get
      Set(value As Model)
        _child = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Child"))
      End Set
    End Property
    Public ReadOnly Property HasChild As Boolean
      Get
        Return _child IsNot Nothing
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Each attribute here picks the converter or display name that the property grid tests read
  ''' back.
  ''' </summary>
  Private Class GridItem
    <TypeConverter(GetType(ZaltaLor.Converter.AxisTypeConverter))>
    Public Property Precision As Integer = 2
    <TypeConverter(GetType(ZaltaLor.Converter.AngleTypeConverter))>
    Public Property Dip As Double = 30.004
    <ZaltaLor.LocalizableDisplayName("Charge_Collar")>
    Public Property Locked As Boolean = True
  End Class

  ''' <summary>
  ''' An enum with no descriptions, used to test the fallback to member names.
  ''' </summary>
  Private Enum Plain
    First
    Second
  End Enum

  <Fact>
  Public Sub LengthConverterConvertsBothWaysAndSurvivesClone()
    ' Metres are the base and feet the target, so 1 m gives 3.28084 ft and 1 ft gives 0.3048 m.
    Dim c As New LengthConverter(Length.Unit.Meters, Length.Unit.Feet)
    Assert.Equal(3.28084, c.ConvertFromBase(1), 5)
    Assert.Equal(0.3048, c.ConvertToBase(1), 10)
    Dim copy = c.Clone()
    Assert.IsType(Of LengthConverter)(copy)
    ' The clone keeps both units: 100 ft gives 30.48 m.
    Assert.Equal(30.48, copy.ConvertToBase(100), 10)
  End Sub

  <Fact>
  Public Sub ConverterIndexRulesAndStreaming()
    Dim angle As New AngleConverter(AngleConverter.Unit.Radians, AngleConverter.Unit.Degrees)
    ' The clone keeps radians to degrees, so π gives 180.
    Assert.Equal(180, angle.Clone().ConvertFromBase(System.Math.PI), 10)
    ' 42 is outside the unit list, so the index stays at Degrees and no name is found.
    angle.TargetIndex = 42
    Assert.Equal(CInt(AngleConverter.Unit.Degrees), angle.TargetIndex)
    Assert.Equal(String.Empty, angle.getName(42))
    ' Every listed converter is rebuilt from its stream index with its base and target.
    For i = 0 To 23
      ' Builds each listed converter type with base 0 and target 1. Its clone must keep the type
      ' and take 2.5 there and back.
      Dim listed = CType(Activator.CreateInstance(UnitConverter.GetUnitConverterFromIndex(i), 0, 1), UnitConverter)
      Assert.IsType(listed.GetType(), listed.Clone())
      Assert.Equal(2.5, listed.Clone().ConvertToBase(listed.ConvertFromBase(2.5)), 6)
    Next
    ' A converter missing from the serialised list writes index -1 and reads back as Nothing.
    Assert.Null(New DensityConverter(0, 0).Clone())
  End Sub

  <Fact>
  Public Sub DoubleWithUnitKeepsBaseValueAcrossDisplayUnits()
    ' BaseValue is stored in metres. DisplayValue is worked out from it in whatever unit is shown.
    Dim distance As New DoubleWithUnit(New LengthConverter(Length.Unit.Meters, Length.Unit.Feet)) With {.BaseValue = 1}
    Assert.Equal(3.28084, distance.DisplayValue, 5)
    ' Changing the display unit leaves the base of 1 m alone, so 1 m now shows as 39.3701 in.
    distance.DisplayUnitIndex = Length.Unit.Inches
    Assert.Equal(39.3701, distance.DisplayValue, 4)
    Assert.Equal(Length.getName(Length.Unit.Inches), distance.DisplayUnitString)
    ' Writing the display value converts back: 12 in gives 0.3048 m.
    distance.DisplayValue = 12
    Assert.Equal(0.3048, distance.BaseValue, 10)
  End Sub

  <Fact>
  Public Sub UnitNumbersCompareAndMultiplyInBaseUnits()
    Dim kilometres As New ZaltaLor.Common.Math.UnitNumbers.Unit()
    ' A kilometre here is the default length unit with the kilo prefix.
    kilometres.Units.Add(ZaltaLor.Common.Math.UnitNumbers.UnitType.Length, New ZaltaLor.Common.Math.UnitNumbers.LengthUnit With {.Prefix = ZaltaLor.Common.Math.UnitNumbers.UnitPrefix.kilo})
    Dim feet As New ZaltaLor.Common.Math.UnitNumbers.Unit()
    feet.Units.Add(ZaltaLor.Common.Math.UnitNumbers.UnitType.Length, New ZaltaLor.Common.Math.UnitNumbers.LengthUnit With {.Unit = ZaltaLor.Common.Math.UnitNumbers.LengthUnit.LengthUnits.foot})
    Dim road As New ZaltaLor.Common.Math.UnitNumbers.Number(2, kilometres)
    Dim copy = road.Clone()
    ' Converting the clone gives 2000 while the original stays 2, so Clone gives an independent
    ' number.
    copy.ConvertToBase()
    Assert.Equal(2000, copy.Value, 9)
    Assert.Equal(2, road.Value)
    Dim wall As New ZaltaLor.Common.Math.UnitNumbers.Number(1000, feet)
    ' Compared in base units: 2000 m against 1000 ft = 304.8 m.
    Assert.True(road > wall)
    ' The product is 2000 × 304.8 = 609600 in base units.
    Assert.Equal(609600, (road * wall).Value, 6)
    Assert.False(road.Equals(CType(Nothing, ZaltaLor.Common.Math.UnitNumbers.Number)))
  End Sub

  <Fact>
  Public Sub NumberBoxRejectsLettersOnKeyPasteAndValidation()
    Using box As New NumericTextBox With {
        .KeyPressEventHandler = New DoubleKeyPressEventHandler(),
        .PasteEventHandler = New DoublePasteEventHandler(),
        .ValidatingEventHandler = New DoubleValidatingEventHandler(),
        .MinMaxCompare = New DoubleMinMaxComparer With {.MinimumValue = 0, .MaximumValue = 10}}
      ' A letter is refused on key press, and a digit is accepted.
      Assert.True(Press(box, "a"c))
      Assert.False(Press(box, "5"c))
      ' The paste handler refuses this call, which pastes "x".
      Assert.False(box.PasteEventHandler.HandlePasteEvent("12", "x", 2, 0))
      box.Text = "abc"
      ' Text that is not a number cancels validation.
      Assert.True(Validate(box))
      box.Text = "15"
      Assert.False(Validate(box))
      ' "15" passes validation but is clamped to the maximum of 10, not rejected.
      Assert.Equal(10, box.Value)
    End Using
  End Sub

  <Fact>
  Public Sub UnitBoxShowsTargetOrBaseUnits()
    Using box As New UnitNumericTextbox With {.Units = New LengthConverter(Length.Unit.Meters, Length.Unit.Feet)}
      box.Value = 2
      ' A value of 2 m is shown in feet, 6.56168.
      Assert.Equal(6.56168, Double.Parse(box.Text), 4)
      box.UpdateUnits(True)
      ' UpdateUnits(True) switches the text to base units, so the box shows "2".
      Assert.Equal("2", box.Text)
      box.Value = Double.NaN
      ' NaN shows as an empty box.
      Assert.Equal(String.Empty, box.Text)
    End Using
  End Sub

  <Fact>
  Public Sub UnitBoxStoresTypedNumberInBaseUnits()
    Using box As New UnitNumericTextbox With {.Units = New LengthConverter(Length.Unit.Meters, Length.Unit.Feet), .ValidatingEventHandler = New DoubleValidatingEventHandler(), .RoundingProvider = New Rounding(Rounding.RoundingOptions.RoundNearest, 0.01)}
      box.Text = "10"
      Assert.False(Validate(box))
      ' The typed 10 is read as feet and stored as 3.048 m, while the text stays in feet.
      Assert.Equal(3.048, box.Value, 10)
      Assert.Equal(10, Double.Parse(box.Text))
    End Using
  End Sub

  <Fact>
  Public Sub NumberComboShowsItemsInTargetUnitsAndKeepsRange()
    Using combo As New NumericComboBox With {.Units = New LengthConverter(Length.Unit.Meters, Length.Unit.Feet), .RoundToNearest = 0.01, .MaximumValue = 10}
      combo.Items.add(1)
      ' An item of 1 m is shown as 3.28084 ft, rounded to 0.01 as 3.28.
      Assert.Equal(3.28, Double.Parse(CStr(DirectCast(combo, ComboBox).Items(0))), 10)
      combo.Text = 6.5616798.ToString()
      Assert.False(Validate(combo))
      ' The typed 6.5616798 ft is stored as 2 m.
      Assert.Equal(2, combo.Value, 6)
      combo.Text = "11"
      Assert.True(Validate(combo))
      ' "11" is refused, and the text goes back to the last accepted value, 2 m shown in feet.
      Assert.Equal(6.5616798, Double.Parse(combo.Text), 6)
      combo.UpdateUnits(True)
      ' Switching to base units shows the item as 1 again.
      Assert.Equal(1, Double.Parse(CStr(DirectCast(combo, ComboBox).Items(0))), 10)
    End Using
  End Sub

  ' Listeners of a number combo read the value it has just taken.
  <Fact>
  Public Sub NumberComboNotifiesWithItsNewValue()
    Using combo As New NumericComboBox With {.MaximumValue = 10}
      Dim seen As Double
      ' The handler reads the combo when the event fires. Seeing 4 means the value is set before
      ' listeners are told.
      AddHandler combo.PropertyChanged, Sub(s, e) seen = combo.Value
      combo.Value = 4
      Assert.Equal(4.0, seen)
    End Using
  End Sub

  ' Picking an entry of a bound unit combo stores that entry in the model at once.
  <Fact>
  Public Sub BoundUnitComboStoresThePickedEntry()
    Dim root As New Model With {.Burden = 1}
    Using combo As New UnitNumericComboBox, controller As New RecursiveDataBindingController(GetType(Model), root)
      combo.Items.AddRange({1.0, 2.0, 3.0})
      controller.add(combo, "Burden")
      ' Selecting index 2 on the inner combo writes 3.0 to the model straight away, with no
      ' validation step.
      combo.Controls.OfType(Of NumericComboBox)().Single().SelectedIndex = 2
      Assert.Equal(3.0, root.Burden)
      Assert.Equal(3.0, combo.Value)
    End Using
  End Sub

  ' A sortable list over an array sorts it and tells its bindings to refresh.
  <Fact>
  Public Sub SortableListSortsAWrappedArrayAndResets()
    Dim list As New SortableBindingList(Of Integer)({3, 1, 2})
    Dim reset = False
    ' Only a Reset notice sets the flag to True.
    AddHandler list.ListChanged, Sub(s, e) reset = e.ListChangedType = ListChangedType.Reset
    list.Sort(Function(a, b) a.CompareTo(b))
    Assert.Equal({1, 2, 3}, list.ToArray())
    Assert.True(reset)
  End Sub

  ' A range written by its converter reads back under a culture with a decimal comma.
  <Fact>
  Public Sub RangeConvertersReadBackTheirOwnText()
    Dim culture = Threading.Thread.CurrentThread.CurrentCulture
    ' de-DE writes decimals with a comma. The round trip only works if the converter writes and
    ' reads with the same culture rules.
    Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
    Try
      Dim plain = TypeDescriptor.GetConverter(GetType(DoubleMinMaxComparer))
      Dim range As DoubleMinMaxComparer = plain.ConvertFromString(plain.ConvertToString(New DoubleMinMaxComparer With {.MinimumValue = 0.5, .MaximumValue = 2.5}))
      Assert.Equal({0.5, 2.5}, {range.MinimumValue, range.MaximumValue})
      Dim delimited = TypeDescriptor.GetConverter(GetType(DoubleDelimitedMinMaxComparer))
      Dim list As DoubleDelimitedMinMaxComparer = delimited.ConvertFromString(delimited.ConvertToString(New DoubleDelimitedMinMaxComparer With {.MinimumValue = 0.5, .MaximumValue = 2.5}))
      Assert.Equal({0.5, 2.5}, {list.MinimumValue, list.MaximumValue})
    Finally
      ' Restores the thread's culture even if an assert fails, so later tests on this thread are
      ' not affected.
      Threading.Thread.CurrentThread.CurrentCulture = culture
    End Try
  End Sub

  ' A generated number format groups and marks decimals in the culture's own way.
  <Fact>
  Public Sub NumberFormatStringFollowsTheCulture()
    Dim culture = Threading.Thread.CurrentThread.CurrentCulture
    Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
    Try
      ' Two decimals are kept, trailing zero included. The culture supplies "." for grouping and
      ' "," for decimals.
      Assert.Equal("1.234,50", (1234.5).ToString(Rounding.GenerateNumberFormatString(2)))
    Finally
      Threading.Thread.CurrentThread.CurrentCulture = culture
    End Try
  End Sub

  ' Without a range, typed entries are stored as they are.
  <Fact>
  Public Sub DelimitedUnitBoxStoresEntriesWithoutARange()
    Using box As New UnitNumericDelimitedTextbox With {.ValidatingEventHandler = New DoubleDelimitedValidatingEventHandler()}
      ' Entries are split on ";".
      box.Text = "1;2"
      Assert.False(Validate(box))
      Assert.Equal({1.0, 2.0}, box.ValueList.ToArray())
    End Using
  End Sub

  <Fact>
  Public Sub DelimitedUnitBoxConvertsClampsAndRejectsEachEntry()
    Using box As New UnitNumericDelimitedTextbox With {
        .Units = New LengthConverter(Length.Unit.Meters, Length.Unit.Feet),
        .ValidatingEventHandler = New DoubleDelimitedValidatingEventHandler(),
        .MinMaxCompare = New DoubleDelimitedMinMaxComparer With {.MinimumValue = 0, .MaximumValue = 10}}
      box.ValueList = New List(Of Double) From {1, 2}
      ' The list {1, 2} m is shown in feet, with entries separated by ";".
      Assert.Equal({3.28084, 6.56168}, box.Text.Split(";"c).Select(Function(t) System.Math.Round(Double.Parse(t), 5)).ToArray())
      box.Text = 3.28084.ToString() & ";x"
      ' One bad entry refuses the whole text.
      Assert.True(Validate(box))
      box.Text = 3.2808398950131.ToString() & ";" & 65.6167979002625.ToString()
      Assert.False(Validate(box))
      ' 3.2808398950131 ft is 1 m. 65.6167979002625 ft is 20 m, which the range clamps to 10 m.
      Assert.Equal({1.0, 10.0}, box.ValueList.Select(Function(v) System.Math.Round(v, 9)).ToArray())
    End Using
  End Sub

  <Fact>
  Public Sub CheckedGroupBoxesEnableChildrenWithTheirTitle()
    Using box As New CheckedGroupBox, box2 As New CheckedGroupBox2, inner As New TextBox, inner2 As New TextBox
      box.Controls.Add(inner)
      box2.Controls.Add(inner2)
      box.Checked = False
      box2.Checked = False
      ' Unchecking a box disables its children but leaves its own check box enabled.
      Assert.False(inner.Enabled)
      Assert.False(inner2.Enabled)
      Assert.True(box.CheckBox.Enabled)
      box2.Checked = True
      Assert.True(inner2.Enabled)
    End Using
  End Sub

  <Fact>
  Public Sub AngleConventionFormatsAndParsesRotation()
    Dim signBased = AngularConverter.GetDefaultRotationConventions()(1)
    ' "R45" gives π/4.
    Assert.Equal(System.Math.PI / 4, signBased.Parse("R45"), 10)
    ' "T90" gives 3π/2, which is −π/2 taken one turn up.
    Assert.Equal(3 * System.Math.PI / 2, signBased.Parse("T90"), 10)
    Assert.Equal(System.Math.PI / 8, signBased.Clone().Parse(signBased.Format(System.Math.PI / 8)), 6)
    ' An unknown prefix gives NaN instead of throwing.
    Assert.True(Double.IsNaN(signBased.Parse("X45")))
    Assert.Equal(System.Math.PI / 2, AngularConverter.GetAzimuthConverter().Parse("90"), 10)
  End Sub

  ' A negative angle reads as the same direction one turn up.
  <Fact>
  Public Sub NegativeAngleFormatsAsItsPositiveTurn()
    Dim signBased = AngularConverter.GetDefaultRotationConventions()(1)
    ' 7π/4, or 315°.
    Dim turn = 2 * System.Math.PI - System.Math.PI / 4
    Assert.Equal(signBased.Format(turn), signBased.Format(-System.Math.PI / 4))
    Assert.Equal(signBased.FormatDecimal(turn, False, 2, True), signBased.FormatDecimal(-System.Math.PI / 4, False, 2, True))
  End Sub

  <Fact>
  Public Sub DumpConventionRoundTripsBothSidesOfHorizontal()
    Dim mathematical = AngularConverter.GetDefaultDumpConventions()(0)
    For Each dump In {System.Math.PI / 4, -System.Math.PI / 4, -System.Math.PI / 2}
      ' Format then Parse returns the dump on both sides of horizontal, down to −π/2.
      Assert.Equal(dump, mathematical.Parse(mathematical.Format(dump, True), True), 6)
    Next
    ' A dump of 0.0005 rad turns into a rotation of exactly 0.
    Assert.Equal(0.0, mathematical.ConvertDumpRadiansToRotationRadians(0.0005))
    Assert.True(Double.IsNaN(mathematical.Parse("", True)))
  End Sub

  <Fact>
  Public Sub AngleBoxShowsAndReadsThroughItsConvention()
    Dim signBased = AngularConverter.GetDefaultRotationConventions()(1)
    Using angle As New AngleDisplayTextbox With {.AngularConvention = signBased}
      ' The inner text box holds the typed text, and OnValidated on it commits that text to the
      ' control's Value.
      Dim inner = angle.Controls.OfType(Of StromaTextbox)().Single()
      Dim validated = GetType(Control).GetMethod("OnValidated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
      angle.Value = System.Math.PI / 4
      Assert.Equal(signBased.Format(System.Math.PI / 4), inner.Text)
      inner.Text = "T90"
      validated.Invoke(inner, {EventArgs.Empty})
      ' The typed "T90" is parsed by the convention into 3π/2.
      Assert.Equal(3 * System.Math.PI / 2, angle.Value, 10)
      inner.Text = "X1"
      validated.Invoke(inner, {EventArgs.Empty})
      ' Text that cannot be parsed leaves the value alone and is replaced with the formatted old
      ' value.
      Assert.Equal(signBased.Format(3 * System.Math.PI / 2), inner.Text)
      angle.IsDumpConvention = True
      angle.Value = 5 * System.Math.PI / 4
      ' Under the dump convention 5π/4 is stored as π/4, one half turn down.
      Assert.Equal(System.Math.PI / 4, angle.Value, 10)
    End Using
  End Sub

  <Fact>
  Public Sub RoundingFollowsItsOption()
    ' Steps of 0.5: rounding 1.2 up gives 1.5 and down gives 1.0.
    Assert.Equal(1.5, New Rounding(Rounding.RoundingOptions.RoundUpTo, 0.5).Round(1.2), 10)
    Assert.Equal(1.0, New Rounding(Rounding.RoundingOptions.RoundDownTo, 0.5).Round(1.2), 10)
    Assert.Equal(1.3, New Rounding(Rounding.RoundingOptions.RoundNearest, 0.1).Round(1.25), 10)
    Assert.Equal(1.234, New Rounding(Rounding.RoundingOptions.NoRounding, 0.1).Round(1.234), 10)
    ' 1.1/0.1 is slightly above 11 in Double, and 0.7/0.1 slightly below 7. The values already on
    ' the step must not move by one step.
    Assert.Equal(1.1, New Rounding(Rounding.RoundingOptions.RoundUpTo, 0.1).Round(1.1), 10)
    Assert.Equal(0.7, New Rounding(Rounding.RoundingOptions.RoundDownTo, 0.1).Round(0.7), 10)
    Dim r As New Rounding(Rounding.RoundingOptions.RoundNearest, -3)
    ' A negative step becomes 1.0.
    Assert.Equal(1.0, r.RoundTo)
    Assert.Equal(2, Rounding.GetRoundingToNearestHundreth().Digits)
    ' Rounding 1.2 up to a step of 1 gives "2".
    Assert.Equal("2", New RoundingWithTrailingZeros(Rounding.RoundingOptions.RoundUpTo, 1, False).RoundToString(1.2))
  End Sub

  <Fact>
  Public Sub TextAndCostFormatting()
    Dim text = ZaltaLor.Common.String.Convert.ToBase32String(System.Text.Encoding.ASCII.GetBytes("foobar"), True)
    ' With padding on, six bytes fill ten base32 characters plus six "=" signs.
    Assert.Equal("MZXW6YTBOI======", text)
    Assert.Equal("foobar", System.Text.Encoding.ASCII.GetString(ZaltaLor.Common.String.Convert.FromBase32StringToByte(text)))
    ' With grouping on, the invariant culture gives "1,234.50".
    Assert.Equal("1,234.50", New Rounding(Rounding.RoundingOptions.RoundNearest, 0.01).RoundToString(1234.5, True, CultureInfo.InvariantCulture))
    Dim price As New CostUnitValue With {.Value = 10, .Unit = Cost.unit.costPerKg}
    price.Unit = Cost.unit.costPerLbs
    ' Changing the unit converts the value: 10 per kg × 0.45359237 kg per lb = 4.5359237 per lb.
    Assert.Equal(4.5359237, price.Value, 6)
    Assert.Equal(-12.5, CType((-12.5).ToString(), CostUnitValue).Value)
    ' Text converts to a cost either as a bare number or as a number followed by a unit name.
    Assert.Equal(12.5, CType((12.5).ToString() & " " & ZaltaLor.Common.Math.Units.Cost.getName(ZaltaLor.Common.Math.Units.Cost.unit.costPerLbs), CostUnitValue).Value)
  End Sub

  <Fact>
  Public Sub ControllerBindsNestedPropertiesAndFollowsReassignment()
    Dim root As New Model With {.Name = "a", .Child = New Model With {.Name = "b"}}
    Using nameBox As New TextBox, childBox As New TextBox, controller As New RecursiveDataBindingController(GetType(Model), root)
      controller.add(nameBox, "Text", "Name", True)
      ' The indexer gives a child controller for the Child property, so childBox binds to
      ' Child.Name.
      controller("Child").add(childBox, "Text", "Name", True)
      Assert.Equal("a", nameBox.Text)
      Assert.Equal("b", childBox.Text)
      root.Child = New Model With {.Name = "c"}
      ' Replacing the child object moves childBox's binding to the new child.
      Assert.Equal("c", childBox.Text)
      controller.BoundObject = Nothing
      ' Clearing the bound object disables the bound controls.
      Assert.False(nameBox.Enabled)
      ' A property the type does not have is refused with ArgumentException.
      Assert.Throws(Of ArgumentException)(Sub() controller.add(nameBox, "Text", "Missing"))
    End Using
  End Sub

  <Fact>
  Public Sub ControllerShortcutsBindNumberBoxesByValue()
    Dim root As New Model With {.Burden = 2}
    Using box As New NumericTextBox With {.ValidatingEventHandler = New DoubleValidatingEventHandler()}, display As New UnitNumericDisplayTextbox, combo As New UnitNumericComboBox, controller As New RecursiveDataBindingController(GetType(Model), root)
      ' The two-argument add binds each number control to the property by its Value.
      controller.add(box, "Burden")
      controller.add(display, "Burden")
      controller.add(combo, "Burden")
      Assert.Equal({2.0, 2.0, 2.0}, {box.Value, display.Value, combo.Value})
      box.Text = "3.5"
      Validate(box)
      ' Text reaches the model only after both Validating and Validated have run on the box.
      GetType(Control).GetMethod("OnValidated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(box, {EventArgs.Empty})
      Assert.Equal(3.5, root.Burden)
    End Using
  End Sub

  ' A box bound to a read-only property can be toggled without writing to it.
  <Fact>
  Public Sub ControllerLeavesReadOnlyPropertiesAlone()
    Dim root As New Model With {.Child = New Model}
    Using box As New CheckedGroupBox, controller As New RecursiveDataBindingController(GetType(Model), root)
      controller.add(box, "HasChild")
      Assert.True(box.Checked)
      box.Checked = False
      ' The read-only HasChild keeps its value after the box is unchecked.
      Assert.True(root.HasChild)
    End Using
  End Sub

  <Fact>
  Public Sub NestedObserverHearsGrandchildChanges()
    Dim root As New Model With {.Child = New Model}
    Dim heard As New List(Of String)
    Dim handler As PropertyChangedEventHandler = Sub(s, e) heard.Add(e.PropertyName)
    ' Attaches the handler to the root and to each object reached through its properties, so the
    ' child's change is heard.
    NestedPropertyChangedObserver.AddNestedPropertyChangedHandlers(root, handler)
    root.Child.Name = "x"
    NestedPropertyChangedObserver.RemoveNestedPropertyChangedHandlers(root, handler)
    root.Child.Name = "y"
    ' Only the change made before the removal is heard.
    Assert.Equal({"Name"}, heard.ToArray())
  End Sub

  ' An object graph that leads back to itself gets the handler once.
  <Fact>
  Public Sub NestedObserverAttachesOnceAroundACycle()
    Dim root As New Model With {.Child = New Model}
    root.Child.Child = root
    Dim heard = 0
    Dim handler As PropertyChangedEventHandler = Sub(s, e) heard += 1
    NestedPropertyChangedObserver.AddNestedPropertyChangedHandlers(root, handler)
    root.Name = "x"
    NestedPropertyChangedObserver.RemoveNestedPropertyChangedHandlers(root, handler)
    ' Following root to child and back to root attaches the handler once per object, and the walk
    ' ends.
    Assert.Equal(1, heard)
  End Sub

  <Fact>
  Public Sub BindingListRangesActOnlyInEngineeringMode()
    Dim list As New ZaltaLor.Common.DataStructures.ExtendedBindingList(Of Integer)(New List(Of Integer))
    Dim added = 0
    AddHandler list.ItemAdded, Sub(sender, e) added += 1
    list.AddRange({1, 2, 3})
    ' Outside engineering mode AddRange adds nothing.
    Assert.Empty(list)
    ' EngineeringMode is shared static state, so the Finally below turns it off again for other
    ' tests.
    ZaltaLor.Common.DataStructures.EngineeringMode.SetValue(True)
    Try
      list.AddRange({1, 2, 3})
      list.RemoveRange({2})
      Assert.Equal({1, 3}, list.ToArray())
      ' Three ItemAdded events in all, all from the second AddRange, so the first call raised
      ' none.
      Assert.Equal(3, added)
    Finally
      ZaltaLor.Common.DataStructures.EngineeringMode.SetValue(False)
    End Try
  End Sub

  <Fact>
  Public Sub LineStyleSurvivesCloneAndInvisibleIsHidden()
    Dim style As New LineStyle2(Color.Red, 2.5F, Drawing2D.DashStyle.Dash)
    ' The clone keeps colour, thickness and dash style.
    Dim copy = style.Clone()
    Assert.Equal(Color.Red.ToArgb(), copy.Color.ToArgb())
    Assert.Equal(2.5F, copy.Thickness)
    Assert.Equal(Drawing2D.DashStyle.Dash, copy.DashStyle)
    Assert.False(LineStyle2.Invisible().isVisible)
  End Sub

  <Fact>
  Public Sub BitmapComparerNeedsSameSizeAndPixels()
    Using a As New Bitmap(2, 2), b As New Bitmap(2, 2), c As New Bitmap(2, 3)
      ' Two blank 2×2 bitmaps are equal. One changed pixel or a different size makes them unequal.
      Assert.True(BitmapEqualityComparer.Equals(a, b))
      b.SetPixel(1, 1, Color.Blue)
      Assert.False(BitmapEqualityComparer.Equals(a, b))
      Assert.False(BitmapEqualityComparer.Equals(a, c))
      Assert.False(BitmapEqualityComparer.Equals(a, Nothing))
      ' Nothing equals only Nothing.
      Assert.True(BitmapEqualityComparer.Equals(Nothing, Nothing))
    End Using
  End Sub

  <Fact>
  Public Sub StylesBuildDefaultsOnFirstReadAndStreamTheirParts()
    Dim arrow As New ArrowLineStyle()
    ' Reading LineStyle on a new arrow gives a black default line.
    Assert.Equal(Color.Black.ToArgb(), arrow.LineStyle.Color.ToArgb())
    Dim polygon As New PolygonStyle()
    ' Fill exists on first read, so its colour can be set without assigning a fill first.
    polygon.Fill.BackgroundColor = Color.Blue
    polygon.Outline = New LineStyle2(Color.Green, 3, Drawing2D.DashStyle.Dot)
    Dim copy = polygon.Clone()
    Assert.Equal(Color.Blue.ToArgb(), copy.Fill.BackgroundColor.ToArgb())
    Assert.Equal(3.0F, copy.Outline.Thickness)
    Dim viewport As New ViewportStyle With {.TopColor = Color.White, .BottomColor = Color.Gray}
    Assert.True(viewport.Equals(New ViewportStyle With {.TopColor = Color.White, .BottomColor = Color.Gray}))
    ' A style with no bottom colour does not equal one with gray.
    Assert.False(viewport.Equals(New ViewportStyle With {.TopColor = Color.White}))
    Dim seen As LineStyle2 = Nothing
    AddHandler polygon.PropertyChanged, Sub(s, e) seen = polygon.Outline
    polygon.Outline = New LineStyle2(Color.Red, 1, Drawing2D.DashStyle.Solid)
    ' The handler sees the new outline, so the value is stored before the event is raised.
    Assert.Same(polygon.Outline, seen)
    Dim text As New TextStyle(New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold))
    text.FontSize = 14
    ' Changing the size keeps the bold style.
    Assert.True(text.TextFont.Bold)
  End Sub

  <Fact>
  Public Sub SequentialNamesCountAndSpellLetters()
    Dim names As New SequentialNamingConvention("R", "-A", True, 1, 2, False, SequentialNamingConvention.RingNamingOriginPosition.Collar, 0)
    ' Starting at 1 with a step of 2 gives R1 then R3, and Reset starts over at R1.
    Assert.Equal({"R1-A", "R3-A"}, {names.GetNextName(), names.GetNextName()})
    names.Reset()
    Assert.Equal("R1-A", names.GetNextName())
    Dim down As New SequentialNamingConvention("", "", False, 27, 1, True, SequentialNamingConvention.RingNamingOriginPosition.Toe, 5)
    ' Names count down from 27 here and are spelt in letters: 27 is "AA" and 26 is "Z".
    Assert.Equal({"AA", "Z"}, {down.GetNextName(), down.GetNextName()})
    ' 53 = 2·26 + 1, spelt "B" then "A".
    Assert.Equal("BA", SequentialNamingConvention.GetAlphaName(53))
    Assert.Equal(String.Empty, SequentialNamingConvention.GetAlphaName(0))
    Assert.Equal(String.Empty, New SequentialNamingConvention().Clone().Prefix)
  End Sub

  <Fact>
  Public Sub RingNamesUseUpAnIndexPerCall()
    Dim rings As New RingNamingConvention With {.Prefix = "R", .IsNumeric = True, .StartIndex = 5, .Increment = 5}
    rings.Reset()
    rings.GetNextName(New ZaltaLor.Common.Math.Geometry.Point3(1, 2, 3))
    rings.GetUniqueNextName(Nothing, Nothing)
    ' With start 5 and step 5, each of the two calls above uses one index (5, then 10), so the
    ' next name is R15.
    Assert.Equal("R15", CType(rings, SequentialNamingConvention).GetNextName())
  End Sub

  <Fact>
  Public Sub NaturalSortOrdersNumbersInsideNames()
    Dim names = {"R10", "R2", "R2A", "R1"}
    ' Digit runs compare by value, so R2 comes before R10, and R2 before R2A. False reverses the
    ' order.
    Assert.Equal({"R1", "R2", "R2A", "R10"}, names.OrderBy(Function(n) n, New ZaltaLor.Common.Sorting.NaturalSortComparer(True)).ToArray())
    Assert.Equal({"R10", "R2A", "R2", "R1"}, names.OrderBy(Function(n) n, New ZaltaLor.Common.Sorting.NaturalSortComparer(False)).ToArray())
  End Sub

  <Fact>
  Public Sub EnumDescriptionsFallBackToNames()
    ' With no description attribute, the member name is used both ways.
    Assert.Equal("Second", ZaltaLor.LocalizableDescriptionAttribute.GetEnumDescription(Plain.Second))
    Assert.Equal(Plain.Second, ZaltaLor.LocalizableDescriptionAttribute.GetEnumeration("Second", GetType(Plain)))
    ' Text matching no member gives Nothing.
    Assert.Null(ZaltaLor.LocalizableDescriptionAttribute.GetEnumeration("None", GetType(Plain)))
    ' A type that is not an enum is refused with ArgumentException.
    Assert.Throws(Of ArgumentException)(Sub() ZaltaLor.LocalizableDescriptionAttribute.GetEnumerationList(GetType(String)))
  End Sub

  ' A value with no member of its own shows its number and reads back from it.
  <Fact>
  Public Sub UndefinedEnumValueRoundTripsThroughItsNumber()
    Dim text = ZaltaLor.LocalizableDescriptionAttribute.GetEnumDescription(CType(5, Plain))
    Assert.Equal("5", text)
    Assert.Equal(CType(5, Plain), ZaltaLor.LocalizableDescriptionAttribute.GetEnumeration(text, GetType(Plain)))
  End Sub

  <Fact>
  Public Sub PropertyGridShowsAndReadsLocalisedEnumText()
    ' The enum's converter is the localising one, so the grid shows and reads the description
    ' text.
    Dim converter = TypeDescriptor.GetConverter(GetType(UnitEnumerations.GeneralUnitType))
    Assert.IsType(Of ZaltaLor.LocalizableEnumDescriptionTypeConverter)(converter)
    Dim shown = converter.ConvertToString(UnitEnumerations.GeneralUnitType.Imperial)
    Assert.Equal("Imperial", shown)
    Assert.Equal(UnitEnumerations.GeneralUnitType.Imperial, converter.ConvertFromString(shown))
    ' The descriptions come back in this order.
    Assert.Equal({"Priming Point", "Toe", "Collar"}, ZaltaLor.LocalizableDescriptionAttribute.GetEnumerationList(GetType(ZaltaLor.Common.Positioning.TablePositionOptions.TimingPositioning)).ToArray())
  End Sub

  <Fact>
  Public Sub AxisAndScaleConvertersReadTheGridsText()
    Dim axis As New ZaltaLor.Converter.AxisTypeConverter
    ' Axis numbers map to names: 0 Automatic, 2 Coarse, 7 Center.
    Assert.Equal("Automatic", axis.ConvertFrom(Nothing, CultureInfo.InvariantCulture, 0))
    Assert.Equal("Coarse", axis.ConvertFrom(Nothing, CultureInfo.InvariantCulture, 2))
    Assert.Equal("Center", axis.ConvertFrom(Nothing, CultureInfo.InvariantCulture, 7))
    Dim scale As New ZaltaLor.Converter.ScaleTypeConverter
    ' "1:50" reads as 50, and "automatic" in lower case reads as 0.
    Assert.Equal(50.0F, scale.ConvertFrom(Nothing, CultureInfo.InvariantCulture, "1:50"))
    Assert.Equal(0, scale.ConvertFrom(Nothing, CultureInfo.InvariantCulture, "automatic"))
    ' A scale not of the form 1:n reads as NaN.
    Assert.True(Single.IsNaN(scale.ConvertFrom(Nothing, CultureInfo.InvariantCulture, "2:50")))
    Assert.Equal("Automatic", scale.ConvertTo(Nothing, CultureInfo.InvariantCulture, 0.0F, GetType(String)))
  End Sub

  <Fact>
  Public Sub GridGetsAxisAndAngleTextsFromTheirConverters()
    Dim item As New GridItem
    Dim properties = TypeDescriptor.GetProperties(item)
    Assert.Equal("Coarse", properties("Precision").Converter.ConvertToString(item.Precision))
    ' The angle converter shows 30.004 as a whole 30°.
    Assert.Equal("30°", properties("Dip").Converter.ConvertToString(item.Dip))
  End Sub

  <Fact>
  Public Sub NegateBindingShowsAndStoresTheInverse()
    Dim item As New GridItem With {.Locked = False}
    ' Setting a BindingContext lets the binding work without a form. CreateControl then pushes the
    ' value into the box.
    Using box As New CheckBox With {.BindingContext = New BindingContext()}
      box.DataBindings.Add(New NegateBinding("Checked", item, "Locked"))
      box.CreateControl()
      ' Locked = False shows as checked.
      Assert.True(box.Checked)
      box.Checked = False
      ' Unchecking writes the inverse back, so Locked becomes True.
      Assert.True(item.Locked)
    End Using
  End Sub

  <Fact>
  Public Sub LocalizableDisplayNameShowsItsResourceText()
    ' The resource text for the display name's key is "Charge Collar".
    Assert.Equal("Charge Collar", TypeDescriptor.GetProperties(GetType(GridItem))("Locked").DisplayName)
  End Sub

  <Fact>
  Public Sub LocalCurrencyFormatsWithAndWithoutTheCulturesSymbol()
    Dim culture = Threading.Thread.CurrentThread.CurrentCulture
    ' en-GB is set for a fixed pound symbol and "," grouping, and the Finally below restores the
    ' thread's culture.
    Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
    Try
      Dim formatter As New ZaltaLor.Common.String.LocalCurrencyFormatter
      Assert.Equal("£", formatter.CurrencySymbol)
      Assert.Equal("£1,234.50", formatter.Format(1234.5))
      Assert.Equal("1,234.50", formatter.FormatWithoutSymbol(1234.5))
    Finally
      Threading.Thread.CurrentThread.CurrentCulture = culture
    End Try
  End Sub

  <Fact>
  Public Sub PointFConverterRoundTrips()
    Dim converter As New ZaltaLor.Converter.PointFTypeConverter
    ' A point converts to text and back to the same point.
    Dim text = converter.ConvertTo(Nothing, CultureInfo.InvariantCulture, New PointF(1.5F, -2.25F), GetType(String))
    Assert.Equal(New PointF(1.5F, -2.25F), converter.ConvertFrom(Nothing, CultureInfo.InvariantCulture, text))
    ' Text with three parts is refused with ArgumentException.
    Assert.Throws(Of ArgumentException)(Sub() converter.ConvertFrom(Nothing, CultureInfo.InvariantCulture, "1,2,3"))
  End Sub

End Class
