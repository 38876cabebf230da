Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.Text
Imports System.ComponentModel
Imports iRing.Utilities.Helpers
Imports ZaltaLor.Common.TypeConversion


Namespace Common.Math

  ''' <summary>
  ''' Rounding class. Configure and use class to perform rounding logic.
  ''' </summary>
  <TypeConverter(GetType(GenericTypeConverter(Of Rounding)))>
  Partial Public Class Rounding
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Members "
    Public Enum RoundingOptions
      <Description("Default state. It indicates that proper mathematical rounding will " &
                 "be followed. Numbers less then five will be rounded down, five and up " &
                 "will be rounded up.")>
      RoundNearest = 0
      <Description("Always rounds up.")>
      RoundUpTo
      <Description("Always rounds down.")>
      RoundDownTo
      <Description("Do not apply rounding.")>
      NoRounding
    End Enum

    Private _RoundingOption As RoundingOptions
    Private _RoundTo As Double
    Private _Digits As Integer

    Public Const PI_ROUND_TO As String = "RoundTo"
    Public Const PI_ROUNDING_OPTIONS As String = "RoundingOptions"

    ''' <summary>
    ''' The option goes straight into its field and raises no event, but roundTo goes through the
    ''' RoundTo setter so the step is clamped and Digits is computed.
    ''' </summary>
    Public Sub New(ByVal roundingOption As RoundingOptions, ByVal roundTo As Double)
      Me._RoundingOption = roundingOption
      Me.RoundTo = roundTo
    End Sub
#End Region

    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region " Public Properties "
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property RoundTo() As Double
      Get
        Return Me._RoundTo
      End Get
      Set(ByVal value As Double)
        ' A zero or negative step becomes 1.0, e.g. -0.5 rounds to whole numbers.
        If value > 0 Then
          Me._RoundTo = value
        Else
          Me._RoundTo = 1.0
        End If

        ' Digits is recomputed on every set and PropertyChanged is raised even if the value is
        ' unchanged, unlike RoundingOption.
        Me._Digits = CountDecimalDigits(Me._RoundTo)

        OnPropertyChanged("RoundTo")
      End Set

    End Property

    Public Property RoundingOption() As RoundingOptions
      Get
        Return Me._RoundingOption
      End Get
      Set(ByVal value As RoundingOptions)
        ' An equal value returns early, so listeners are notified only on a real change.
        If Me._RoundingOption = value Then Return

        Me._RoundingOption = value
        OnPropertyChanged("RoundingOption")
      End Set
    End Property

    Public ReadOnly Property Digits() As Integer
      Get
        Return Me._Digits
      End Get
    End Property
#End Region

#Region " Rounding Methods "
    Public Overridable Function Round(ByVal value As Double) As Double
      Dim newValue As Double

      Select Case Me._RoundingOption
        'since when rounding .5 and down, the expected result is up, we need to multiply the number by -1, and -1 to undo this effect.
        Case RoundingOptions.RoundDownTo
          ' With a negated step, ceiling moves toward the lower grid point, e.g. 2.37 with step
          ' 0.1 gives ratio -23.7, ceiling -23, times -0.1 = 2.3.
          newValue = RoundUpDown(value, -1.0 * Me._RoundTo)
        Case RoundingOptions.NoRounding
          newValue = value
        Case RoundingOptions.RoundNearest
          newValue = RoundNear(value, Me._RoundTo)
        Case RoundingOptions.RoundUpTo
          newValue = RoundUpDown(value, Me._RoundTo)
        ' Enum values outside the four defined options leave the value unrounded.
        Case Else
          newValue = value
      End Select

      Return newValue
    End Function

    ''' <summary>
    ''' Formats with the current culture. Derived classes override this overload, and the
    ''' two-argument overload calls it when formatting is on.
    ''' </summary>
    Public Overridable Function RoundToString(ByVal value As Double) As String
      Return RoundToString(value, True, CultureInfo.CurrentCulture)
    End Function
    ''' <summary>
    ''' When formatResults is False, the rounded value gets a plain ToString in the current culture.
    ''' When it is True, the call goes through the overridable one-argument overload, so a
    ''' subclass's formatting applies.
    ''' </summary>
    Public Function RoundToString(ByVal value As Double, formatResults As Boolean) As String
      Dim retValue As String
      Dim tempValue As Double
      Dim emptyFormat As Boolean

      If Not formatResults Then
        emptyFormat = True
      End If

      If emptyFormat Then
        tempValue = Round(value)
        retValue = tempValue.ToString
      Else
        retValue = RoundToString(value)
      End If

      Return retValue
    End Function
    Public Function RoundToString(ByVal value As Double, ByVal formatResults As Boolean, ByVal provider As System.IFormatProvider) As String
      Dim retValue As String
      Dim tempValue As Double
      Dim formattedDecimals As String

      If formatResults = False Then
        tempValue = Round(value)
        retValue = tempValue.ToString(provider)
        Return retValue
      Else
        If Not RoundingOption = RoundingOptions.NoRounding Then
          ' The format text from LanguageManager is filled with Digits, so a step of 0.01 passes
          ' 2. Under NoRounding, Digits does not constrain the output.
          formattedDecimals = String.Format(LanguageManager.GetInstance.GetText("Math_FormatSpecifier"), Me.Digits)
          tempValue = Round(value)
          retValue = tempValue.ToString(formattedDecimals, provider)
        Else
          tempValue = Round(value)
          retValue = tempValue.ToString(provider)
        End If
      End If
      Return retValue
    End Function
    ''' <summary>
    ''' Rounds to the nearest multiple of delta, with halves going away from zero: for step 5, 7
    ''' gives 5, 7.5 gives 10 and -7.5 gives -10.
    ''' </summary>
    Private Function RoundNear(ByVal value As Double, ByVal delta As Double) As Double
      Dim newValue As Double
      Dim ratio As Double
      Dim rounded As Double

      ratio = value / delta
      rounded = System.Math.Round(ratio, MidpointRounding.AwayFromZero)
      newValue = delta * rounded

      Return newValue
    End Function
    ''' <summary>
    ''' Ceiling of value/delta times delta. With a positive step this rounds up, e.g. 7 with step 5
    ''' gives ratio 1.4, ceiling 2, so 10. Round passes a negative delta for rounding down.
    ''' </summary>
    Private Function RoundUpDown(ByVal value As Double, ByVal delta As Double) As Double
      Dim newValue As Double
      Dim ratio As Double
      Dim rounded As Double

      ratio = value / delta
      ' The ratio is first rounded to 9 places, so a value already on the grid, such as 1.1 on a
      ' grid of 0.1 (ratio 11.000000000000002), keeps its step.
      rounded = System.Math.Ceiling(System.Math.Round(ratio, 9))
      newValue = delta * rounded

      Return newValue
    End Function
    ''' <summary>
    ''' Counts the digits after the point by trimming zeros from both ends of the fraction's text.
    ''' For 0.25, "0.25" becomes ".25", and 3 - 1 = 2. For 2.5, the fraction 0.5 gives 1, and whole
    ''' steps give 0. Steps above Int32.MaxValue make Convert.ToInt32 throw.
    ''' </summary>
    Private Function CountDecimalDigits(ByVal input As Double) As Integer
      Dim wholePart As Integer = Convert.ToInt32(System.Math.Floor(input))
      Dim temp As Decimal = CDec(input) - wholePart
      Dim decimalCount As Integer
      If temp = 0D Then
        decimalCount = 0
      Else
        decimalCount = temp.ToString.Trim("0"c).Length - 1
      End If
      Return decimalCount
    End Function
    ''' <summary>
    ''' Generates a standard number format string whith comma or period separator.
    ''' </summary>
    Public Shared Function GenerateNumberFormatString(ByVal decimalPlaces As Integer) As String
      Dim groupFormatString As String
      Dim stringBuilder As StringBuilder

      ' Create formatting string
      stringBuilder = New StringBuilder(10)

      ' Format strings always take ',' and '.'; the culture's own marks replace them on output.
      groupFormatString = String.Format("#{0},#0{1}", NumberFormatInfo.InvariantInfo.NumberGroupSeparator, NumberFormatInfo.InvariantInfo.NumberDecimalSeparator)
      stringBuilder.Append(groupFormatString)

      Dim cont As Integer = decimalPlaces
      Dim val As Integer = 1
      While val <= cont
        stringBuilder.Append("0")
        val += 1
      End While
      Return stringBuilder.ToString

    End Function
#End Region

#Region "Misc Methods"
    Public Shared Function GetRoundingToNearestOne() As Rounding
      Return New Rounding(Rounding.RoundingOptions.RoundNearest, 1.0)
    End Function

    Public Shared Function GetRoundingToNearestTenth() As Rounding
      Return New Rounding(Rounding.RoundingOptions.RoundNearest, 0.1)
    End Function

    Public Shared Function GetRoundingToNearestHundreth() As Rounding
      Return New Rounding(Rounding.RoundingOptions.RoundNearest, 0.01)
    End Function

    Public Shared Function GetRoundingToNearestThousandth() As Rounding
      Return New Rounding(Rounding.RoundingOptions.RoundNearest, 0.001)
    End Function

    ''' <summary>
    ''' The step is 10^-n, so n = 3 gives 0.001 and a negative n gives whole steps, e.g. -2 gives
    ''' 100.
    ''' </summary>
    Public Shared Function GetRoundingToNearestNthValue(ByVal n As Integer) As Rounding
      Return New Rounding(Rounding.RoundingOptions.RoundNearest, System.Math.Pow(10.0, CDbl(-n)))
    End Function
#End Region

  End Class

End Namespace
