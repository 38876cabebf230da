Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace Common.Components
''' <summary>
''' Panel whose background is a linear gradient from StartColor to EndColor at GradientAngle degrees.
''' </summary>
<Designer(GetType(GradientPanelDesigner))>
Public Class GradientPanel
    Inherits Panel

    Private _startColor As Color = SystemColors.Control
    Private _endColor As Color = SystemColors.ControlDark
    ''' <summary>
    ''' The default of 0 degrees runs the gradient from left to right.
    ''' </summary>
    Private _gradientAngle As Single

    Public Sub New()
        ' ResizeRedraw repaints the whole surface on resize, since the gradient is stretched over
        ' the full client rectangle; double buffering stops flicker.
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Public Sub New(container As IContainer)
        Me.New()
        ' Registering with the container lets it dispose this panel along with the form's other
        ' components.
        container.Add(Me)
    End Sub

    Public Property StartColor As Color
        Get
            Return _startColor
        End Get
        Set(value As Color)
            _startColor = value
            ' Each setter invalidates, so a new colour or angle shows on the next paint.
            Invalidate()
        End Set
    End Property

    Public Property EndColor As Color
        Get
            Return _endColor
        End Get
        Set(value As Color)
            _endColor = value
            Invalidate()
        End Set
    End Property

    Public Property GradientAngle As Single
        Get
            Return _gradientAngle
        End Get
        Set(value As Single)
            _gradientAngle = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' LinearGradientBrush rejects an empty rectangle, so a panel with zero width or height
        ' paints nothing.
        If ClientRectangle.Width = 0 OrElse ClientRectangle.Height = 0 Then Return
        ' The brush is disposed after each paint and fills the whole client area in place of the
        ' base background.
        Using brush As New LinearGradientBrush(ClientRectangle, _startColor, _endColor, _gradientAngle)
            e.Graphics.FillRectangle(brush, ClientRectangle)
        End Using
    End Sub
End Class
End Namespace
