' Edits a single Double as text. When the Validating event fires, the text is parsed, clamped by
' MinMaxCompare if one is set, and stored through Value. Assigning Value rewrites the text,
' formatted by RoundingProvider. Two Round overloads turn a Double or raw text into the string
' that is shown, so the displayed text can differ from the stored unrounded value.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports ZaltaLor.Common.Math
Namespace Common.BindingComponents
  <System.ComponentModel.LicenseProvider(GetType(MyLicenserProvider))>
  Public Class NumericTextBox

    Shared Sub New()
      System.ComponentModel.LicenseManager.Validate(GetType(NumericTextBox))
    End Sub

    Public Property MinMaxCompare() As DoubleMinMaxComparer
    Public Property RoundingProvider() As Rounding

    Public Overridable Property Value() As Double
      Get
        Return _Value
      End Get
      Set(ByVal Value As Double)
        ' NaN never equals itself, so assigning NaN always reaches the text update.
        Dim isSame As Boolean = _Value = Value
        If isSame Then
          Return
        End If
        _Value = Value
        ' Stores the exact value but shows the rounded string.
        Text = Round(Value)
      End Set
    End Property
    Private _Value As Double

    Protected Overridable Sub ValidatingHandler(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Validating
      Dim d As Double = 0
      Dim cancel As Boolean = ValidatingEventHandler.CancelValidatingEvent(Me.Text)
      If cancel Then
        ResetTextBox()
        e.Cancel = True
        Return
      Else
        ' Text that fails to parse neither cancels validation nor changes Value, so the previous
        ' value stays.
        If Double.TryParse(Me.Text, d) Then
          ' Infinite or NaN input resets the box and keeps focus.
          If (Double.IsInfinity(d) OrElse Double.IsNaN(d)) Then
            ResetTextBox()
            e.Cancel = True
            Return
          End If
          If (MinMaxCompare Is Nothing) Then
            Value = d
          Else
            ' The clamped result goes through the Value setter, so the text is rewritten in
            ' rounded form.
            Value = MinMaxCompare.Compare(d)
          End If
        End If
      End If
    End Sub

    Protected Function Round(ByVal value As Double) As String
      Dim returnString As String = ""
      ' NaN shows as empty text whether or not a provider is set.
      If Double.IsNaN(value) Then
        returnString = String.Empty
      ElseIf RoundingProvider Is Nothing Then
        returnString = value.ToString()
      ElseIf Double.IsPositiveInfinity(value) Then
        returnString = Double.PositiveInfinity.ToString
      ElseIf Double.IsNegativeInfinity(value) Then
        returnString = Double.NegativeInfinity.ToString
      Else
        returnString = RoundingProvider.RoundToString(value)
      End If
      Return returnString
    End Function

    Protected Overridable Function Round(ByVal value As String) As String
      Dim returnString As String = ""
      Dim num As Double = 0
      Dim flag As Boolean = False
      flag = Double.TryParse(value, num)
      If flag Then
        If (RoundingProvider Is Nothing) Then
          ' Without a provider the original text is returned untouched, not a normalized number.
          returnString = value.ToString()
        Else
          returnString = RoundingProvider.RoundToString(num)
        End If
      Else
        ' Unparseable text becomes empty.
        returnString = String.Empty
      End If
      Return returnString
    End Function
  End Class
End Namespace
