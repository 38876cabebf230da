Imports System.ComponentModel

Namespace Notification
    ''' <summary>
    ''' Glow notice laid over its owner control, PositionFromEdgeOfControl pixels from the edge that
    ''' RelativePosition names, with an optional image at its left.
    ''' </summary>
    <ToolboxItem(False)>
    Public Class NotificationControl2
        Inherits GlowControl

        Public Enum PositionType
            BottomMiddle
        End Enum

        ''' <summary>
        ''' GlowControl draws the message inside a margin of this many pixels.
        ''' </summary>
        Private Const GLOW_MARGIN As Integer = 22

        Private ReadOnly _owner As Control

        Public Property Image As Image
        Public Property PositionFromEdgeOfControl As Integer
        Public Property RelativePosition As PositionType
        Public Property HorizontalTextAlignment As StringAlignment

        Public Sub New(ByVal message As String, ByVal owner As Control)
            Me.Message = message
            Me.Opacity = 1
            _owner = owner
        End Sub

        ''' <summary>
        ''' Sizes the notice to its message and image, places it on the owner and shows it.
        ''' </summary>
        Public Sub DisplayNotification()
            Dim textSize As Size = TextRenderer.MeasureText(Message, Font)
            Dim imageSize As Size = If(Image Is Nothing, Size.Empty, Image.Size)
            Me.Size = New Size(textSize.Width + imageSize.Width + Padding.Horizontal + GLOW_MARGIN,
                               System.Math.Max(textSize.Height, imageSize.Height) + Padding.Vertical + GLOW_MARGIN)
            Select Case RelativePosition
                Case PositionType.BottomMiddle
                    Me.Location = New Point((_owner.ClientSize.Width - Width) \ 2, _owner.ClientSize.Height - Height - PositionFromEdgeOfControl)
            End Select
            _owner.Controls.Add(Me)
            Me.BringToFront()
            Me.Show()
        End Sub

        Protected Overrides Sub OnPaint(ByVal pe As PaintEventArgs)
            MyBase.OnPaint(pe)
            If Image IsNot Nothing Then
                pe.Graphics.DrawImage(Image, Padding.Left + GLOW_MARGIN \ 2, (Height - Image.Height) \ 2)
            End If
        End Sub

    End Class
End Namespace
