' Draws a square check box that toggles between unchecked and checked when a mouse button is
' released, and is compiled only when NO_LICENSE is 0. OnResize keeps the control square and
' recomputes the check-mark points and pen width, which OnPaintBackground then uses to draw the
' mark over the background. OnMouseUp raises StateChanging, flips the state unless a handler
' cancels, then raises StateChanged. Hot tracking and the disabled color both swap BackColor and
' share one saved color, so the order of mouse and enable changes decides which color is restored.
#If NO_LICENSE = 0 Then

Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Common.Components
''' <summary>
''' This WinForms Control Checks and UnChecks.
''' </summary>
<LicenseProvider(GetType(ComponentLicenseProvider))> _
<DefaultEvent("MouseDown")> _
Partial Public NotInheritable Class iRingCheckBox
    Inherits UserControl

    ''' <summary>
    ''' Validates the license once per type, before the first instance; an unlicensed use throws
    ''' here.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(iRingCheckBox))
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Event StateChanging(sender As Object, e As iRingCheckBoxEventArgs)
    Public Event StateChanged(sender As Object, e As iRingCheckBoxEventArgs)

#Region "iRing CheckBox Enums and ComponentModel Declerations"
    'Box State ENUM
    Public Enum iRingCheckBoxState
        UnChecked
        Checked
    End Enum

    Private _value As iRingCheckBoxState

    'iRingCheckBox State
    <Description("The state of the check box."), _
    DisplayName("Value"), _
    Category("iRing Checkbox")> _
    Public Property Value() As iRingCheckBoxState
        Get
            Return _value
        End Get
        Set(value As iRingCheckBoxState)
            ' Setting Value in code changes the state and repaints but raises neither
            ' StateChanging nor StateChanged; only a mouse-up raises those.
            _value = value
            Refresh()
        End Set
    End Property

    'HotTracking
    Private _hotTrackingColor As Color
    <Category("iRing Checkbox"), _
    DisplayName("HotTrackingColor"), _
    Description("The background color that the box changes to when the mouse enters it.")> _
    Public Property HotTrackingColor() As Color
        Get
            Return _hotTrackingColor
        End Get
        Set(value As Color)
            _hotTrackingColor = value
        End Set
    End Property

    'Hot Tracking Enable
    Private _enableHotTracking As Boolean
    <Description("Enables the background of the box to change when the mouse enters."), _
    Category("iRing Checkbox")> _
    Public Property EnableHotTracking() As Boolean
        Get
            Return _enableHotTracking
        End Get
        Set(value As Boolean)
            _enableHotTracking = value
        End Set
    End Property

    'Disabled BackColor
    Dim _disabledBackColor As Color
    <Category("iRing Checkbox"), _
    DisplayName("DisabledBackColor"), _
    Description("The backcolor to switch the box to when it is disabled.")> _
    Public Property DisabledBackColor() As Color
        Get
            Return _disabledBackColor
        End Get
        Set(value As Color)
            _disabledBackColor = value
        End Set
    End Property

    'User Lock Property
    Dim _userLock As Boolean
    <Description("Prevent the user from changing the state of the control."), _
    DisplayName("User Lock"), _
    Category("iRing Checkbox")> _
    Public Property UserLock() As Boolean
        Get
            Return _userLock
        End Get
        Set(value As Boolean)
            _userLock = value
        End Set
    End Property


#End Region

    Private Sub DrawCheckMark(ByVal g As Graphics)

        ' Unchecked clears the whole surface to BackColor. Checked draws the three-point line with
        ' antialiasing on top of the background the base class has already painted.
        Select Case _value
            Case iRingCheckBoxState.UnChecked
                g.Clear(BackColor)
            Case iRingCheckBoxState.Checked

                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                ' The pen width and points come from the last resize, so the mark scales with the
                ' control.
                Using checkPen As New Pen(ForeColor, _thickness)
                    g.DrawLines(checkPen, _checkmarkCoordinates)
                End Using
        End Select
    End Sub

    Private Sub CalculateCheckCoordinates()
        ' 0.1 Is here a ratio for linewidth to control width
        _checkmarkCoordinates = CalculateCheckMarkCoordinates()
        _thickness = CalculateCheckBoxThickNess(Height)
    End Sub
    Private _thickness As Integer
    Private Function CalculateCheckBoxThickNess(ByVal height As Integer, Optional ByVal ratio As Single = 0.1F) As Integer
        Return CInt(height * ratio)
    End Function
    Private Function CalculateCheckMarkCoordinates(Optional ByVal ratio As Single = 0.1F) As Point()
        ' 0.1 Is here a ratio for linewidth to control width
        Dim moveY As Integer = CInt(Height * ratio)
        Dim moveX As Integer = CInt(Width * ratio)

        ' Three margins come off the height but only two off the width. This leaves twice as much
        ' room below the mark as above it; for a height of 50 that is 5 above and 10 below.
        Dim checkRecHeight As Integer = Height - 3 * moveY
        Dim checkRecWidth As Integer = Width - 2 * moveX

        Dim moveStartY As Integer = moveY
        Dim moveStartX As Integer = moveX

        ' Integer division truncates, so the elbow of the mark can sit a pixel short of an exact
        ' third.
        Dim tmpHeight As Integer = checkRecHeight \ 3
        Dim tmpWidth As Integer = checkRecWidth \ 3

        ' Worked example for a 50 by 50 control: moveX and moveY are 5, the box is 40 wide and 35
        ' high, and the thirds are 13 and 11. That gives the points (5,27), (18,40) and (45,5):
        ' the line runs down to the lower-left elbow, then up to the top-right corner.
        Dim p(2) As Point
        p(0) = New Point(moveStartX, moveStartY + 2 * tmpHeight)
        p(1) = New Point(moveStartX + tmpWidth, moveStartY + checkRecHeight)
        p(2) = New Point(moveStartX + checkRecWidth, moveStartY)
        Return p
    End Function
    Private _checkmarkCoordinates() As Point

    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As System.Drawing.Color)
            MyBase.ForeColor = value
            _foreColor = value
        End Set
    End Property
    Dim _foreColor As Color

    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(value As System.Drawing.Color)
            MyBase.BackColor = value
            _backColor = MyBase.BackColor
        End Set
    End Property
    Dim _backColor As Color
    Dim _previousBackColor As Color

    'Enabled changed
    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)

        ' Disabling saves the current BackColor and shows DisabledBackColor; enabling puts the
        ' saved color back.
        If Not Enabled Then
            _previousBackColor = BackColor
            BackColor = _disabledBackColor
        Else
            BackColor = _previousBackColor
        End If
    End Sub

    'On Mouse Enter
    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)

        ' Saves BackColor on entry so OnMouseLeave can restore it. With hot tracking off, neither
        ' handler touches the color.
        If (_enableHotTracking) Then
            _previousBackColor = BackColor
            BackColor = _hotTrackingColor
            Refresh()
        End If
    End Sub

    'On Mouse Leave
    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)

        If (_enableHotTracking) Then
            BackColor = _previousBackColor
            Refresh()
        End If
    End Sub

    'On Mouse Down
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
    End Sub

    'On Mouse Up
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        ' A locked control raises no events at all, not even StateChanging.
        If UserLock Then
            Return ' to prevent the control  change its state
        End If

        ' The args start with the state from before the toggle, so StateChanging handlers see the
        ' current value and can set Cancel.
        Dim eve As iRingCheckBoxEventArgs = New iRingCheckBoxEventArgs(e, Value)

        RaiseEvent StateChanging(Me, eve)

        If Not eve.Cancel Then
            Select Case _value
                Case iRingCheckBoxState.UnChecked
                    _value = iRingCheckBoxState.Checked
                Case iRingCheckBoxState.Checked
                    _value = iRingCheckBoxState.UnChecked
            End Select

            Refresh()
        End If

        ' Runs whether or not the toggle was cancelled. StateChanged therefore always follows
        ' StateChanging and reports the resulting state, which is unchanged when cancelled.
        eve.CheckBoxState = Value

        RaiseEvent StateChanged(Me, eve)
    End Sub

    'On Paint Background 
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        MyBase.OnPaintBackground(e)
        ' Because the mark is drawn during the background pass, it is redrawn on every background
        ' paint, including each Refresh call.
        DrawCheckMark(e.Graphics)
    End Sub

    'On Resize
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Forces a square control. When this changes Height it causes a nested resize, which finds
        ' the sides already equal and goes no further.
        Height = Width
        ' Coordinates and thickness are recalculated only here, so they follow the current size.
        CalculateCheckCoordinates()
        Refresh()
    End Sub

End Class
End Namespace
#End If
