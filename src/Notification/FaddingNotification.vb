' Shows a notification form with a title, message and optional image, placed near its owner's
' bottom right corner and optionally closed by a one-shot timer. The constructor wires Load to
' positioning and Shown to the timer, so UseShutdownTimer and ShutdownTimerDelay must be set
' before the form is shown, while the other setters change the label or height at once.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Namespace Notification
Public Class FaddingNotification

    ''' <summary>
    ''' The title goes in the caption. The form lines up with its owner's bottom right corner when
    ''' it loads, and starts the shutdown timer once shown.
    ''' </summary>
    Public Sub New(ByVal title As String, ByVal message As String, ByVal text_font As Font)
        InitializeComponent()
        Me.Text = title
        MessageLabel.Text = message
        MessageLabel.Font = text_font
        AddHandler Me.Load, AddressOf AlignToOwner
        AddHandler Me.Shown, AddressOf InitializeShutdownTimer
    End Sub

    Public Sub New(ByVal title As String, ByVal message As String, ByVal text_font As Font, ByVal img As Image)
        Me.New(title, message, text_font)
        IconPictureBox.Image = img
    End Sub

    Public WriteOnly Property MessageAlignment As ContentAlignment
        Set(ByVal value As ContentAlignment)
            MessageLabel.TextAlign = value
        End Set
    End Property

    Public WriteOnly Property UseShutdownTimer As Boolean
        Set(ByVal value As Boolean)
            useShutdownTimerValue = value
        End Set
    End Property
    Public WriteOnly Property ShutdownTimerDelay As Integer
        Set(ByVal value As Integer)
            shutdownTimerDelayValue = value
        End Set
    End Property
    Public WriteOnly Property MessageColor As Color
        Set(ByVal value As Color)
            MessageLabel.ForeColor = value
        End Set
    End Property
    Public WriteOnly Property FormHeight As Integer
        Set(ByVal value As Integer)
            Me.Height = value
        End Set
    End Property

#Region " -- Shutdown Timer --"

    Private shutdownTimer As Timer
    Private useShutdownTimerValue As Boolean
    Private shutdownTimerDelayValue As Integer
    Private Sub InitializeShutdownTimer(ByVal sender As Object, ByVal e As EventArgs)

        ' The flag and delay are read only here, once per Shown, so later changes do not affect an
        ' open form.
        If useShutdownTimerValue = True Then

            shutdownTimer = New Timer

            ' Interval is in milliseconds, so a delay of 5000 closes the form about five seconds
            ' after it appears.
            shutdownTimer.Interval = shutdownTimerDelayValue
            AddHandler shutdownTimer.Tick, AddressOf shutdownTimer_Tick

            shutdownTimer.Start()

        End If

    End Sub

    Private Sub AlignToOwner(ByVal sender As Object, ByVal e As EventArgs)

        ' Needs an Owner at load time. Example: owner Left 100 and Width 800 with form Width 300
        ' gives Left 575, so the form's right edge sits 25 pixels inside the owner's.
        Me.Left = Owner.Left + Owner.Width - Me.Width - 25
        Me.Top = Owner.Top + Owner.Height - Me.Height - 25

    End Sub

    Private Sub shutdownTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)

        ' Stopping first makes the tick fire only once before the close.
        shutdownTimer.Stop()
        Me.Close()

    End Sub

#End Region

End Class
End Namespace
