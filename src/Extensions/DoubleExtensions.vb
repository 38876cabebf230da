Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Extensions
''' <summary>
''' Tolerant comparisons, NaN tests and decimal formatting for Double.
''' </summary>
Public Module DoubleExtensions

    ''' <summary>
    ''' True when the two values differ by no more than precision. Two NaN values count as
    ''' equal, so a setter given NaN over NaN sees no change.
    ''' </summary>
    <Extension()>
    Public Function EffectivelyEquals(value As Double, other As Double, Optional precision As Double = 0.000001) As Boolean
        If Double.IsNaN(value) OrElse Double.IsNaN(other) Then Return Double.IsNaN(value) AndAlso Double.IsNaN(other)
        Return value = other OrElse System.Math.Abs(value - other) <= precision
    End Function

    <Extension()>
    Public Function EffectivelyZero(value As Double, Optional precision As Double = 0.000001) As Boolean
        Return System.Math.Abs(value) <= precision
    End Function

    <Extension()>
    Public Function isNanOrZero(value As Double) As Boolean
        Return Double.IsNaN(value) OrElse value = 0
    End Function

    <Extension()>
    Public Function isNanOrLessThanOrEqualToZero(value As Double) As Boolean
        Return Double.IsNaN(value) OrElse value <= 0
    End Function

    <Extension()>
    Public Function IsNanOrInfinity(value As Double) As Boolean
        Return Double.IsNaN(value) OrElse Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Formats with the given number of decimals in the current culture; without trailing zeros
    ''' the decimals are dropped where they are zero, so 2.50 shows as 2.5.
    ''' </summary>
    <Extension()>
    Public Function FormatDecimal(value As Double, digits As Integer, show_trailing_zeros As Boolean) As String
        Dim decimals As String = New String(If(show_trailing_zeros, "0"c, "#"c), System.Math.Max(digits, 0))
        Return value.ToString(If(decimals.Length = 0, "0", "0." & decimals), CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Formats a value in the converter's target unit: converted from the base unit when
    ''' convert_from_base is set, then given decimals, and followed by the unit name after the
    ''' separator when show_unit is set, e.g. "25 ms".
    ''' </summary>
    <Extension()>
    Public Function FormatDecimal(value As Double, converter As Common.Math.Units.UnitConverter, convert_from_base As Boolean, digits As Integer, show_trailing_zeros As Boolean, show_unit As Boolean, separator As Char) As String
        Dim shown As Double = If(convert_from_base, converter.ConvertFromBase(value), value)
        Dim text As String = shown.FormatDecimal(digits, show_trailing_zeros)
        Return If(show_unit, text & separator & converter.TargetUnit, text)
    End Function

    ''' <summary>
    ''' The value held within [minimum, maximum], as Ranges.Clamp gives it.
    ''' </summary>
    <Extension()>
    Public Function Clamp(value As Double, minimum As Double, maximum As Double) As Double
        Return Common.Math.Ranges.Clamp(minimum, maximum, value)
    End Function

End Module
End Namespace
