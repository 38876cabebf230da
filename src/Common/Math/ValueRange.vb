Namespace Common.Math
  ''' <summary>
  ''' An object that represents a value range and basic range related methods.
  ''' </summary>
  Public Class ValueRange

#Region "Properties"
    Private _min As Double
    Private _max As Double
    Private _range As Double

    ''' <summary>
    ''' Gets the minimum value of the range.
    ''' </summary>
    Public ReadOnly Property Minimum() As Double
      Get
        Return Me._min
      End Get
    End Property

    ''' <summary>
    ''' Gets the maximum value of the range.
    ''' </summary>
    Public ReadOnly Property Maximum() As Double
      Get
        Return Me._max
      End Get
    End Property

    ''' <summary>
    ''' Gets the value of the range.
    ''' </summary>
    Public ReadOnly Property Range() As Double
      Get
        Return Me._range
      End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Maps a relative value to the range (i.e. assigns a real value
    ''' between min and max that is the same relative distance from min to max
    ''' in the range as relative_value is within the 0-1 range.
    ''' </summary>
    ''' <param name="value">The relative value to assign to the range (based in the 0-1 range).</param>
    ''' <returns>The real value that represents value in the range.</returns>
    Public Function GetValueInRange(ByVal value As Double) As Double
      ' Uses this instance's bounds, so it throws when Minimum is not below Maximum.
      Return Me.GetValueInRange(Me.Minimum, Me.Maximum, value)
    End Function

    ''' <summary>
    ''' Maps a relative value to the range (i.e. assigns a real value
    ''' between min and max that is the same relative distance from max to min
    ''' in the range as relative_value is within the 0-1 range.
    ''' </summary>
    ''' <param name="value">The relative value to assign to the range (based in the 0-1 range).</param>
    ''' <returns>The real value that represents value in the range.</returns>
    Public Function GetValueInInverseRange(ByVal value As Double) As Double
      ' The width comes from the Range property, not from Maximum minus Minimum.
      Return Me.GetValueInInverseRange(Me, value)
    End Function

    ''' <summary>
    ''' Maps a relative value to the range (i.e. assigns a real value
    ''' between minimum and maximum that is the same relative distance from minimum to maximum
    ''' in the range as relative_value is within the 0-1 range.
    ''' </summary>
    ''' <param name="minimum">The minimum of the range.</param>
    ''' <param name="maximum">The maximum of the range.</param>
    ''' <param name="relative_value">The relative value to assign to the range (based in the 0-1 range).</param>
    ''' <returns>The real value that represents value in the range.</returns>
    Public Function GetValueInRange(ByVal minimum As Double, ByVal maximum As Double, ByVal relative_value As Double) As Double
      ' Accepts 0 through 1 inclusive. NaN fails both comparisons, so it is not rejected and the
      ' result is NaN.
      If relative_value > 1 OrElse relative_value < 0 Then
        Throw New ArgumentException(Messages.Invalid_RelativeValue)
      End If
      ' Equal bounds are rejected too, so a zero-width range throws.
      If minimum >= maximum Then
        Throw New ArgumentException(Messages.Invalid_Range)
      End If

      ' Special cases
      ' relative_value = 0 => min
      ' relative_value = 1 => max
      ' relative_value = 0.5 => mid

      Dim result As Double = minimum + (maximum - minimum) * relative_value
      ' Example: minimum 10, maximum 20 and relative value 0.25 give 10 + 10 * 0.25 = 12.5.
      Return result
    End Function

    ''' <summary>
    ''' Maps a relative value to the range (i.e. assigns a real value
    ''' between value range minium and maximum that is the same relative distance from maximum to minimum
    ''' in the range as relative_value is within the 0-1 range.
    ''' </summary>
    ''' <param name="value_range">The ValueRange.</param>
    ''' <param name="relative_value">The relative value to assign to the range (based in the 0-1 range).</param>
    ''' <returns>The real value that represents value in the range.</returns>
    Public Function GetValueInInverseRange(ByVal value_range As ValueRange, ByVal relative_value As Double) As Double
      ' The order of the bounds is not checked here. A null value_range throws
      ' NullReferenceException only after the relative value passes.
      If relative_value > 1 OrElse relative_value < 0 Then
        Throw New ArgumentException(Messages.Invalid_RelativeValue)
      End If

      ' Special cases
      ' relative_value = 0 => max
      ' relative_value = 1 => min
      ' relative_value = 0.5 => mid

      Dim result As Double = value_range.Maximum - value_range.Range * relative_value
      ' Example: maximum 20, range 10 and relative value 0.25 give 20 - 10 * 0.25 = 17.5.
      Return result
    End Function
#End Region

  End Class

End Namespace
