' Edits a list of numbers as one text string with the values separated by semicolons. On
' validation the text may first pass through MinMaxCompare, and is then parsed into _Values. After
' validation the list is rounded and written back as text. SetText and Round(String) both round by
' parsing, rounding each number and joining again. Empty text, tokens that fail to parse, and
' infinite or NaN values are dropped along the way, so the stored list can be shorter than what
' was typed.
Imports ZaltaLor.Common.Math

Namespace Common.BindingComponents
  <System.ComponentModel.LicenseProvider(GetType(MyLicenserProvider))>
  Public Class NumericDelimitedTextBox
      ''' <summary>
      ''' Separator used both to join values for display and to split typed text.
      ''' </summary>
      Const delimitedchar As Char = ";"c

      Shared Sub New()
          System.ComponentModel.LicenseManager.Validate(GetType(NumericDelimitedTextBox))
      End Sub

      Public Shadows Property MinMaxCompare() As DoubleDelimitedMinMaxComparer

      ''' <summary>
      ''' The setter compares references, not contents, so assigning the same list instance after
      ''' changing its items does not refresh the text.
      ''' </summary>
      Public Overridable Property ValueList() As List(Of Double)
          Get
              Return _Values
          End Get
          Set(ByVal Value As List(Of Double))
              If _Values Is Value Then Exit Property
              _Values = Value
              ' Rounds only the displayed text; _Values keeps the unrounded numbers.
              SetText()
          End Set
      End Property
      Private _Values As List(Of Double)

      Private Sub NumericDelimitedTextBox_FormatChanged(sender As Object, e As EventArgs)
          ' Writes the stored values without rounding.
          Text = ToDelimitedString(_Values)
      End Sub

      Protected Overrides Sub ValidatingHandler(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
          ' When the event is cancelled, the box is reset and focus stays.
          Dim doCheck As Boolean = Not ValidatingEventHandler.CancelValidatingEvent(Me.Text)
          If doCheck Then
              Dim txt As String = Me.Text
              If MinMaxCompare IsNot Nothing Then
                  ' The comparer works on the whole delimited string, before it is parsed.
                  txt = MinMaxCompare.Compare(txt)
              End If
              ' Assigns the field directly, bypassing the ValueList setter, so the text is not
              ' rewritten until OnValidated calls SetText.
              _Values = FromDelimitedString(txt)
          Else
              ResetTextBox()
              e.Cancel = True
          End If
      End Sub


      Protected Overrides Sub OnValidated(ByVal e As System.EventArgs)
          ' When validation was forced by Enter, the typed text is left as it is rather than being
          ' reformatted.
          Dim doCheck As Boolean = Not IsValidationByEnterForced
          If doCheck Then
              SetText()
          End If
          MyBase.OnValidated(e)
      End Sub

      Protected Overridable Sub SetText()
          Text = ToDelimitedString(Round(_Values))
      End Sub

      Protected Overrides Function Round(ByVal value As String) As String
          Dim roundIsNull As Boolean = RoundingProvider Is Nothing

          If roundIsNull Then
              ' With no rounding provider the text is returned untouched, even if it has tokens
              ' that will not parse.
              Return value
          Else
              Return ToDelimitedString(Round(FromDelimitedString(value)))
          End If
      End Function

      Protected Overloads Function Round(ByVal values As List(Of Double)) As List(Of Double)
          ' Returns the same list instance, so non-finite values are kept in this case.
          If RoundingProvider Is Nothing Then Return values
          ' Empty input maps to Nothing, which ToDelimitedString shows as an empty string.
          If values Is Nothing OrElse values.Count = 0 Then Return Nothing
          Dim ret_val As New List(Of Double)
          For Each d As Double In values
              If Double.IsInfinity(d) OrElse Double.IsNaN(d) Then
                  Continue For
              End If
              ret_val.Add(RoundingProvider.Round(d))
          Next
          Return ret_val
      End Function

      Protected Function ToDelimitedString(ByVal values As List(Of Double)) As String
          If values Is Nothing OrElse values.Count = 0 Then Return String.Empty
          ' Each value uses its default culture-sensitive ToString, e.g. {1.5, 2} gives "1.5;2".
          Return String.Join(delimitedchar, values)
      End Function

      Protected Function FromDelimitedString(ByVal values As String) As List(Of Double)
          If String.IsNullOrEmpty(values) Then
              Return Nothing
          End If

          ' Split keeps empty tokens, e.g. "1;;2" gives "1", "", "2"; the empty one fails TryParse
          ' and is skipped, yielding {1, 2}.
          Dim vals_assplit As String() = values.Split(delimitedchar)
          Dim vlcount As Integer = vals_assplit.Count()

          If vlcount = 0 Then
              Return New List(Of Double)
          End If

          Dim ret_val As New List(Of Double)
          For Each s As String In vals_assplit
              Dim d As Double = Double.NaN
              ' Parsing uses the current culture; a token such as "abc" is silently dropped rather
              ' than rejecting the whole text.
              If Double.TryParse(s, d) Then
                  If Double.IsInfinity(d) OrElse Double.IsNaN(d) Then
                      Continue For
                  End If
                  ret_val.Add(d)
              End If
          Next
          Return ret_val
      End Function
  End Class
End Namespace
