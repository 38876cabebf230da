Imports System.ComponentModel
Imports ZaltaLor.Common.Math
Namespace Common.Components
<LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class NumericTextBox

    Shared Sub New()
        LicenseManager.Validate(GetType(NumericTextBox))
    End Sub

#Region " Overrides "

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)

        Dim DS As String = CultureHelper.NumberDecimalSeparator, NS As String = CultureHelper.NegativeSign
        Dim TestString As String = Me.Text 'define the current string so we dont breack it
        ' The text is built as it would read after the keystroke, so the checks below see the
        ' replaced selection.
        TestString = TestString.Remove(Me.SelectionStart, Me.SelectionLength) 'Remove any highlighted text
        ' A negative sign past the first position rejects the key; the separator is accepted only
        ' if absent or inside the replaced selection.
        TestString = TestString.Insert(Me.SelectionStart, e.KeyChar) 'insert the currently pressed key
        'The following code checks the following conditions...
        '   * If the text contains Negative Symbol, then any attempted negative operations will be cancelled
        '   * If the key is a control char (including delete or backspace).. it is allowed
        '   * If the key is a digit...it is allowed
        '   * If the key is a "." then it is allowed only if it exists once (IE 4.5.3.2 etc will be unexisting)
        '   * if the key is the equivalent of the negative symbol on the keyboard, then it is ONLY allowed to occur
        ' at the first character in the textbox
        e.Handled = TestString.LastIndexOf(NS) > 0 Or Not (Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) OrElse ((e.KeyChar = DS And Not Me.Text.Contains(DS)) Or (e.KeyChar = DS And Me.SelectedText.Contains(DS))) OrElse (e.KeyChar = NS And Me.SelectionStart = 0))

        MyBase.OnKeyPress(e)

    End Sub

    ''' <summary>
    ''' A paste whose result would not parse as a Double is dropped by not passing the message on;
    ''' an empty result also fails.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Const WM_PASTE As Integer = &H302

        'This will prevent a paste operation from occuring if it 
        'contains an invalid character or string

        Dim ProcessedMessage As Boolean = (m.Msg = WM_PASTE)

        If ProcessedMessage Then
            Dim TestString As String = Me.Text
            TestString = TestString.Remove(Me.SelectionStart, Me.SelectionLength) 'Remove any highlighted text
            TestString = TestString.Insert(Me.SelectionStart, My.Computer.Clipboard.GetText) 'Insert what is being pasted
            Dim TestDouble As Double = 0
            If Not Double.TryParse(TestString, TestDouble) Then
                Return
            End If
        End If

        MyBase.WndProc(m)

    End Sub

    Protected Overrides Sub OnValidated(ByVal e As System.EventArgs)

        ' When IsValidatingEventRaised is false the base is not called, so Validated subscribers
        ' are not notified and the text stays unformatted.
        Dim IsHandled As Boolean = Me.IsValidatingEventRaised
        If IsHandled Then
            Me.Text = Format(Me.DoubleValue)
        Else
            Return
        End If

        MyBase.OnValidated(e)

    End Sub

#End Region

    Private dplaces As Double
    <Description("The number of decimal places that the text box should hold. For example, entering a value of 0.01 means that the number will be rounded to 2 decimal places to the neareat 0.01 value. 10.34564 will be rounded to 10.35.")> _
<Category("iRing")> _
<DisplayName("Decimal Places")> Public Property DecimalPlaces() As Double
        Get
            Return dplaces
        End Get
        Set(ByVal value As Double)
            ' Changing this does not reformat the current text; it applies at the next set or
            ' validation.
            dplaces = value
        End Set
    End Property


    Private mroundingOption As Rounding.RoundingOptions
    <Description("The option to use when rounding the number.")> _
    <Category("iRing")> _
    <DisplayName("Rounding Option")> Public Property RoundingOptions() As Rounding.RoundingOptions
        Get
            Return mroundingOption
        End Get
        Set(ByVal value As Rounding.RoundingOptions)
            mroundingOption = value
        End Set
    End Property

    ''' <summary>
    ''' Infinity and NaN bypass rounding and come back as their culture text.
    ''' </summary>
    Private Overloads Function Format(ByVal value As Double) As String

        Dim FString As String

        'Negative Infinity
        If Double.IsNegativeInfinity(value) Then
            FString = Double.NegativeInfinity.ToString
            Return FString
        End If

        'Positive Infinity
        If Double.IsPositiveInfinity(value) Then
            FString = Double.PositiveInfinity.ToString
            Return FString
        End If

        'NaN Value
        If Double.IsNaN(value) Then
            FString = Double.NaN.ToString
            Return FString
        End If

        'Define the format for the string
        Dim ac As New ZaltaLor.Common.Math.Rounding(mroundingOption, dplaces)

        FString = ac.RoundToString(value)

        Return FString

    End Function

    Private Overloads Function Format(ByVal value As String) As String

        Dim FString As String,
            ICheck As Double

        ' Unparseable input formats to an empty string.
        If Double.TryParse(value, ICheck) Then
            Dim ac As New ZaltaLor.Common.Math.Rounding(mroundingOption, dplaces)
            FString = ac.RoundToString(ICheck)
        Else
            FString = ""
        End If

        Return FString

    End Function


    <Description("The default number to assign")> _
    <DisplayName("Double Value")> _
    <Category("iRing")> Public Property DoubleValue() As Double
        Get
            Dim X As Double
            ' Text that does not parse reads as 0, so an empty box and 0 look alike.
            If Not Double.TryParse(Me.Text, X) Then
                X = 0
            End If

            Return X
        End Get
        Set(ByVal Value As Double)
            ' Values are stored rounded with the current settings, so reading back can differ from
            ' what was set.
            Me.Text = Format(Value)
        End Set
    End Property


    Private Const WM_PASTE As Integer = &H302
End Class


End Namespace
