Namespace Common.Math.Units
  ''' <summary>
  ''' Weight value conversion class that provides static methods for conversion different weights.
  ''' </summary>
  Public NotInheritable Class Weight

#Region "Construction"
    ''' <summary>
    ''' Hidden constructor.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region

#Region "Enums"
    ''' <summary>
    ''' Weight Types.
    ''' </summary>
    Public Enum unit
      ''' <summary>
      ''' These values index the factor array in Convert, so they must stay 0 to 5 with no gaps. A
      ''' new unit also needs a new factor slot.
      ''' </summary>
      kilogram = 0
      pound = 1
      grams = 2
      grains = 3
      ton = 4
      tonne = 5
    End Enum
#End Region

#Region "Static Methods"

    ''' <summary>
    ''' Converts weight from given unit to another.
    ''' </summary>
    ''' <param name="value">The value to convert.</param>
    ''' <param name="from_unit">The unit to convert from.</param>
    ''' <param name="to_unit">The unit to convert to.</param>
    ''' <returns>Returns the converted value.</returns>
    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
      ' The same unit returns the input untouched, skipping the multiply and divide and their
      ' rounding.
      If from_unit = to_unit Then
        Return value
      End If

      Dim _value As Double
      ' An upper bound of 5 gives six slots, one per enum member. Each factor is kilograms per one
      ' unit.
      Dim units(5) As Double
      units(unit.kilogram) = 1
      units(unit.pound) = 0.45359237
      units(unit.grams) = 0.001
      units(unit.grains) = 0.00006479891
      units(unit.ton) = 907.18474
      units(unit.tonne) = 1000

      ' Converts to kilograms first, then into the target unit. Example: 2 pounds to grams is 2 *
      ' 0.45359237 = 0.90718474 kg, then / 0.001 = 907.18474.
      _value = value * units(from_unit)
      Return _value / units(to_unit)
    End Function

    ''' <summary>
    ''' Gets the short name of given weight unit.
    ''' </summary>
    ''' <param name="type">One of the values of <see cref="unit">weights</see> enumeration.</param>
    ''' <returns>Returns the name of given unit.</returns>
    Public Shared Function getName(ByVal type As unit) As String
      ' Built on the first call and kept for all later calls.
      Static _weights As Dictionary(Of unit, String)
      If _weights Is Nothing Then
        _weights = New Dictionary(Of unit, String)
        With _weights
          .Add(unit.kilogram, UnitStrings.str_kg1)
          .Add(unit.pound, UnitStrings.str_lbs)
          .Add(unit.grams, UnitStrings.String78)
          .Add(unit.grains, UnitStrings.str_gr)
          .Add(unit.ton, UnitStrings.str_ton)
          .Add(unit.tonne, UnitStrings.String81)
        End With
      End If
      ' A value outside the enum throws KeyNotFoundException.
      Return _weights(type)
    End Function

    ''' <summary>
    ''' Gets the full name of given weight unit.
    ''' </summary>
    ''' <param name="type">One of the values of <see cref="unit">weights</see> enumeration.</param>
    ''' <returns>Returns the full name of given unit.</returns>
    Public Shared Function GetFullName(ByVal type As unit) As String
      ' The resource strings are read once, when the dictionary is first built.
      Static _weights As Dictionary(Of unit, String)
      If _weights Is Nothing Then
        _weights = New Dictionary(Of unit, String)
        With _weights
          .Add(unit.kilogram, iRing.GlobalResources.Localizable.Common.str_Kilograms)
          .Add(unit.pound, iRing.GlobalResources.Localizable.Common.str_Pounds)
          .Add(unit.grams, iRing.GlobalResources.Localizable.Common.str_Grams)
          .Add(unit.grains, iRing.GlobalResources.Localizable.Common.str_Grains)
          .Add(unit.ton, iRing.GlobalResources.Localizable.Common.str_Tons)
          .Add(unit.tonne, iRing.GlobalResources.Localizable.Common.str_Tonnes)
        End With
      End If
      Return _weights(type)
    End Function

#End Region

  End Class

End Namespace
