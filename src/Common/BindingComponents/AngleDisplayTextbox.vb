Imports System.ComponentModel
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Classes
Namespace Common.BindingComponents
''' <summary>
''' Control that is used to display an <see cref="Angle"/>.  This is also suitable
''' binding to a Database window.
''' </summary>
Public Class AngleDisplayTextbox

#Region " Class Level "
    ''' <summary>
    ''' Ratio between the horizontal screen DPI and the default of 96 DPI.
    ''' </summary>
    Private Shared dpiXDivider As Single

    ''' <summary>
    ''' Width of the value portion of the <see cref="AngleDisplayTextbox"/> at 96 DPI.
    ''' This is used to define the width of the text box area on the control.
    ''' </summary>
    Private xAngleTextBoxWidth As Int32

    ''' <summary>
    ''' When TRUE, resizing the inner textbox does not lay out the control again.
    ''' </summary>
    Private xIsValid As Boolean
    ''' <summary>
    ''' Keeps track of whether the user can enter data into the control or not.
    ''' </summary>
    Private xIsEditable As Boolean

    ''' <summary>
    ''' Indicates whether the actual <see cref="AngleConventions.Value">angle
    ''' value</see> should be displayed using the <see cref="AngleConventions.Convention">traverse
    ''' convention</see> or just a regular mathematical convention which can have a range
    ''' from 0-360 degrees.  Having a seperate property in this control will allow it to be
    ''' independent of the <see cref="AngleParser"/> that is currently being
    ''' used.  Ergo, when directional angles have to be used for azimuths, then this can
    ''' be set to FALSE, where as regular masking angle can use a mathematical convention
    ''' instead.
    ''' </summary>
    Private xIsDumpConvention As Boolean


    ''' <summary>
    ''' Determines if the Angular convention requires an 
    ''' angular convention operation to be employed or not.
    ''' </summary>
    Private xIgnoreAngularConverter As Boolean

    Private xRoundingProvider As Math.Rounding

#End Region

#Region " Constructor "

    Shared Sub New()
        ' Zero means the screen DPI has not been read yet. The first size change of any instance
        ' measures it, and every instance shares the result.
        AngleDisplayTextbox.dpiXDivider = 0
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region " Properties "

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
        ' The shared DPI divider is read first, before this instance lays out its textbox and unit
        ' label.
        SizeHandler(Me)
        SizeHandler()
    End Sub

    Public Overrides Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            MyBase.Font = Value
            ' Each child is assigned explicitly, so it follows this font even if it had a font of
            ' its own.
            Me.StromaTextbox.Font = Value
            Me.UnitLabel.Font = Value
        End Set
    End Property

#Region " AngleTextBoxWidth "

    ''' <summary>
    ''' How wide is the total value area which can display a value.
    ''' </summary>
    <RefreshProperties(RefreshProperties.All)> _
    Public Property AngleTextBoxWidth() As Integer
        Get
            Return xAngleTextBoxWidth
        End Get
        Set(ByVal value As Integer)
            Dim tAngleTextboxWidth As Integer
            xAngleTextBoxWidth = value
            tAngleTextboxWidth = CInt(xAngleTextBoxWidth * AngleDisplayTextbox.dpiXDivider)
            Me.StromaTextbox.Width = tAngleTextboxWidth
        End Set
    End Property

    ''' <summary>
    ''' Returns the width occupied by the unit label contained 
    ''' within the Angle display textbox.
    ''' </summary>
    <RefreshProperties(RefreshProperties.All)> _
    Public ReadOnly Property UnitLabelWidth() As Integer
        Get
            Dim tangleTextWidth As Integer
            tangleTextWidth = CInt(Me.xAngleTextBoxWidth * AngleDisplayTextbox.dpiXDivider)
            ' This converts the scaled textbox width back to 96 DPI. With a divider of 1.25 and a
            ' width of 50, 62 / 1.25 = 49.6 rounds to 50, so a Width of 82 leaves 32.
            Return Width - CInt(tangleTextWidth / AngleDisplayTextbox.dpiXDivider)
        End Get
    End Property

#End Region

#Region " IsEditable "

    ''' <summary>
    ''' Controls whether the user can enter values into this control, or not.
    ''' </summary>
    <Description("Indicates whether the user can enter values into the control or not.")>
    <RefreshProperties(RefreshProperties.All)>
    <DisplayName("Is Editable")> _
    Public Property IsEditable() As Boolean
        Get
            Return Me.xIsEditable
        End Get
        Set(ByVal value As Boolean)
            Me.xIsEditable = value
            If Me.xIsEditable Then
                ' A read-only box is also taken out of the tab order, so tabbing skips it.
                Me.TabStop = True
                Me.StromaTextbox.ReadOnly = False
                Me.StromaTextbox.BackColor = System.Drawing.SystemColors.Window
                Me.StromaTextbox.BorderStyle = Windows.Forms.BorderStyle.Fixed3D
            Else
                Me.TabStop = False
                Me.StromaTextbox.ReadOnly = True
                Me.StromaTextbox.BackColor = System.Drawing.SystemColors.Control
                Me.StromaTextbox.BorderStyle = Windows.Forms.BorderStyle.None
            End If
        End Set
    End Property

#End Region

#Region " TextboxBackColor "

    ''' <summary>
    ''' Controls the back color of the <see cref="StromaTextbox"/>
    ''' </summary>
    <DisplayName("Textbox Back Color")>
    <RefreshProperties(RefreshProperties.All)>
    <Description("Controls the back color of the textbox used for data entry.")>
    Public Property TextboxBackColor() As Color
        Get
            Return StromaTextbox.BackColor
        End Get
        Set(ByVal value As Color)
            StromaTextbox.BackColor = value
        End Set
    End Property

#End Region

#Region " TextboxAlignment "

    ''' <summary>
    ''' Controls the alignment in the underlying <see cref="StromaTextbox"/>
    ''' </summary>
    <RefreshProperties(RefreshProperties.All)>
    <DisplayName("Textbox Alignment")>
    <Description("Controls how the text is aligned within the textbox.")> _
    Public Property TextboxAlignment() As System.Windows.Forms.HorizontalAlignment
        Get
            Return StromaTextbox.TextAlign
        End Get
        Set(ByVal value As Windows.Forms.HorizontalAlignment)
            StromaTextbox.TextAlign = value
        End Set
    End Property

#End Region

#Region " IsDumpConvention "

    ''' <summary>
    ''' <para>
    ''' Everytime a value is requested from the respective angle parser.  Make sure that
    ''' the value returned is translated into the proper convention (IE NS&lt;-->SE or Mathematical 
    ''' convention)
    ''' </para>
    ''' </summary>
    <Description("Indicates that the text box will display the angle as if it were a dump convention angle, affectively ignoring the 3rd and 4th quadrant.")>
    <RefreshProperties(RefreshProperties.All)>
    <DisplayName("Is Dump Convention")>
    Public Property IsDumpConvention() As Boolean
        Get
            Return xIsDumpConvention
        End Get
        Set(ByVal value As Boolean)
            xIsDumpConvention = value
        End Set
    End Property

#End Region

    <DisplayName("Ignore Angular Converter")>
    <RefreshProperties(RefreshProperties.All)>
    <Description("No angular conversion will be applied to the input values. It is up to the code to do that.")>
    Public Property IgnoreAngularConverter() As Boolean
        Get
            Return xIgnoreAngularConverter
        End Get
        Set(value As Boolean)
            xIgnoreAngularConverter = value
        End Set
    End Property


    Public Property RoundingProvider As Math.Rounding
        Get
            Return xRoundingProvider
        End Get
        Set(value As Math.Rounding)
            xRoundingProvider = value
        End Set
    End Property

#End Region

#Region " Methods "

    Private Sub SizeHandler()
        ' The control is never shorter than its textbox. The textbox is then centred vertically in
        ' it.
        If Me.Height < Me.StromaTextbox.Height Then
            Me.Height = Me.StromaTextbox.Height
        End If
        '
        Me.StromaTextbox.Top = (Me.Height - Me.StromaTextbox.Height) \ 2
        '
        Me.UnitLabel.Location = New System.Drawing.Point(Me.StromaTextbox.Width, 0)
        ' The unit label starts at the textbox's right edge and takes up the rest of the width.
        Me.UnitLabel.Width = Me.Width - Me.StromaTextbox.Width
    End Sub

    ''' <summary>
    ''' Shared method.  Will determine the value of the X DPI divider.
    ''' </summary>
    ''' <param name="instance">Control used to read the screen DPI.</param>
    Private Shared Sub SizeHandler(ByVal instance As AngleDisplayTextbox)
        'Get the textbox control to display the data nicely.
        If dpiXDivider > 0 Then
        Else
            Using graphicsCardScreen As System.Drawing.Graphics = instance.CreateGraphics
                ' At 120 DPI the divider is 120 / 96 = 1.25, so an AngleTextBoxWidth of 50 gives
                ' CInt(62.5) = 62 pixels.
                dpiXDivider = graphicsCardScreen.DpiX / 96
            End Using
        End If
    End Sub

    Private xValue As Double
    Public Property Value() As Double
        Get
            Return (xValue)
        End Get
        Set(ByVal value As Double)
            ' An unchanged value does not refresh the text. Changes in convention or rounding
            ' reach the display only through the AngularConvention setter or a new value.
            If xValue = value Then
                Exit Property
            End If
            Me.xValue = value
            Me.SetTextBoxValue()
        End Set
    End Property

    Private Sub SetDisplayValue(ByVal value As Double)
        ' Rounding applies only when the converter is ignored or no converter is set.
        If Me.RoundingProvider IsNot Nothing Then
            Me.StromaTextbox.Text = Me.RoundingProvider.RoundToString(value)
        Else
            Me.StromaTextbox.Text = value.ToString
        End If
    End Sub

    Private xAngularConvention As Math.IAngleConverter
    Public Property AngularConvention() As Math.IAngleConverter
        Get
            Return (xAngularConvention)
        End Get
        Set(ByVal value As Math.IAngleConverter)
            ' While no converter is set, assigning always refreshes the text, even when Nothing is
            ' assigned again.
            If xAngularConvention IsNot Nothing AndAlso xAngularConvention.Equals(value) Then
                Exit Property
            End If
            Me.xAngularConvention = value
            Me.SetTextBoxValue()
        End Set
    End Property
    ''' <summary>
    ''' Grabs the value and formats it accordingly.
    ''' </summary>
    Private Sub SetTextBoxValue()
        ' IgnoreAngularConverter is checked before AngularConvention, so a converter that has been
        ' set is still skipped.
        If Me.xIgnoreAngularConverter Then
            SetDisplayValue(Me.xValue)
            Me.UnitLabel.Text = "hrs"
        ElseIf Me.xAngularConvention Is Nothing Then
            SetDisplayValue(Me.xValue)
            Me.UnitLabel.Text = "hr"
        Else
            If Me.xIsDumpConvention Then
                ' Dump convention needs the converter to be an AngularConverter. Any other
                ' IAngleConverter makes CType throw InvalidCastException.
                Dim ClearMad As AngularConverter = CType(Me.xAngularConvention, AngularConverter)
                ' The fold overwrites the stored value, not just the text, so Value then returns
                ' the folded angle. For example, (4.0 + π) Mod 2π ≈ 0.858.
                Select Case ClearMad.whichQuadrant(Me.xValue)
                    Case AngularConverter.QuadrantNumber.quad3, AngularConverter.QuadrantNumber.quad4
                        'Q3 becomes Q1, and Q4 becomes Q2.
                        Me.xValue = (Me.xValue + System.Math.PI) Mod (2 * System.Math.PI)
                End Select
            End If
            ' Text formatted by the converter never goes through RoundingProvider.
            Me.StromaTextbox.Text = Me.xAngularConvention.Format(Me.xValue, False, Nothing, False)
            Me.UnitLabel.Text = "hrs"
        End If
    End Sub

#End Region

#Region " Ugly Stuff "

    Private Sub StromaTextbox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles StromaTextbox.Resize
        If Not Me.xIsValid Then
            SizeHandler()
        End If
    End Sub

    ''' <summary>
    ''' This runs on Validated, not on every keystroke, so typed text is parsed only once validation
    ''' has passed.
    ''' </summary>
    Private Sub StromaTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StromaTextbox.Validated
        Dim ClearMad As String
        Dim TextWithDoubleValue As Double
        If Me.IgnoreAngularConverter Then
            ClearMad = Me.StromaTextbox.Text
            TextWithDoubleValue = 0.0
            ' If the text does not parse, the previous value is kept and the typed text stays in
            ' the box.
            If Double.TryParse(ClearMad, TextWithDoubleValue) Then
                ' The field is written directly, bypassing the Value setter, so the user's text is
                ' not reformatted.
                Me.xValue = TextWithDoubleValue
            End If
        Else
            SetInputValue(Me.StromaTextbox.Text)
        End If
        ' This raises the control's own Validated after the value is stored, so handlers read the
        ' new value.
        OnValidated(e)
    End Sub

    ''' <summary>
    ''' Parses the text entered by the user into the value of the control.
    ''' </summary>
    Private Sub SetInputValue(ByVal txt As String)
        Dim xParsingValue1 As Boolean = (Me.xAngularConvention IsNot Nothing)
        Dim tConvertedAngle As Double
        Dim tValue As Double = 0.0
        Dim tParsedDouble As Boolean
        If xParsingValue1 Then
            tConvertedAngle = Me.xAngularConvention.Parse(txt, False)
            ' NaN means the converter could not parse the text. The box is refilled from the last
            ' good value.
            If Double.IsNaN(tConvertedAngle) Then
                Me.SetTextBoxValue()
                Exit Sub
            End If
            '
            tConvertedAngle = tConvertedAngle Mod (2 * System.Math.PI)
            Me.xValue = tConvertedAngle
        Else
            tParsedDouble = Double.TryParse(txt, tValue)
            If tParsedDouble Then
                Me.xValue = tValue
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
