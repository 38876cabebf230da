' Paints a message centred in a filled text area, optionally framed by a translucent glow, onto an
' offscreen bitmap that is then copied to the screen with its alpha scaled by Opacity. When
' Transparent is on, the background pass first draws images of overlapping sibling controls that
' lie behind this one, so they show through the transparent back colour. Only the Transparent
' setter invalidates, so values given to the other properties appear on the next repaint.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Namespace Notification
<ToolboxItem(False)>
Public Class GlowControl
    Inherits Control

#Region " -- Prevent Flickering when Paint GlassGlowControl"
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)

        MyBase.OnPaintBackground(e)
        Dim makeTransparent As Boolean = Transparent

        ' Child index 0 is the front of the z-order, so the loop runs from the backmost sibling up
        ' to the one just behind this control, painting each over the previous.
        If (makeTransparent) Then
            If Parent Is Nothing Then
                Return
            End If
            Dim index As Integer = Parent.Controls.GetChildIndex(Me)
            Dim zorder As Integer = Parent.Controls.Count - 1

            For i As Integer = zorder To index + 1 Step -1
                Dim ctrl As Control = Parent.Controls(i)
                Dim bound As Rectangle = ctrl.Bounds
                If (bound.IntersectsWith(Bounds)) Then
                    If (ctrl.Visible) Then
                        Using bmp As New Bitmap(ctrl.Width, ctrl.Height)
                            ctrl.DrawToBitmap(bmp, ctrl.ClientRectangle)
                            ' Shifts the origin by the sibling's offset from this control, for
                            ' example sibling Left 50 and this Left 80 draws it 30 pixels left,
                            ' and the next line undoes the shift.
                            e.Graphics.TranslateTransform(ctrl.Left - Left, ctrl.Top - Top)
                            e.Graphics.DrawImage(bmp, Point.Empty)
                            e.Graphics.TranslateTransform(Left - ctrl.Left, Top - ctrl.Top)
                        End Using
                    End If
                End If
            Next
        End If
    End Sub
#End Region

#Region "Declaration"
    Private transparentValue As Boolean
#End Region

#Region "Properties"
    Property Transparent As Boolean
        Get
            Return transparentValue
        End Get
        Set(ByVal value As Boolean)
            transparentValue = value

            ' Turning Transparent off leaves BackColor as it was.
            If value = True Then
                BackColor = Color.Transparent
            End If

            Invalidate()
        End Set
    End Property
    Public Property GlowColor As Color
    Public Property DisplayGlow As Boolean
    Public Property FontColor As Color
    Public Property TextAreaBackColor As Color
    Public Property Opacity As Single
    Public Property Message As String
#End Region

#Region " -- Paint GlassGlow Control --"
    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)

        MyBase.OnPaint(pe)
        Dim bmp As New Bitmap(Width, Height)
        Dim grap As Graphics = Graphics.FromImage(bmp)

        ' ################ BitMap, Graph
        Try
            grap.SmoothingMode = SmoothingMode.AntiAlias
            Using graphpath As New GraphicsPath
                ' ################ Draw Glow
                If DisplayGlow = True Then

                    ' ################ Glow Color
                    Using sb As New SolidBrush(Color.FromArgb(50, GlowColor)),
                               pen As New Pen(sb, 6)
                        pen.LineJoin = LineJoin.Round

                        ' The four overlapping strokes at alpha 50 build denser colour toward the
                        ' inside; with Width 200 the rectangles run from x 3 with width 190 down
                        ' to x 9 with width 178.
                        graphpath.AddRectangle(New Rectangle(3, 3, Width - 10, Height - 10))
                        grap.DrawPath(pen, graphpath)
                        ' AddRectangle appends to the path, so Reset keeps each stroke from
                        ' redrawing the earlier rectangles, and it leaves the path empty for the
                        ' text area.
                        graphpath.Reset()

                        graphpath.AddRectangle(New Rectangle(5, 5, Width - 14, Height - 14))
                        grap.DrawPath(pen, graphpath)
                        graphpath.Reset()

                        graphpath.AddRectangle(New Rectangle(7, 7, Width - 18, Height - 18))
                        grap.DrawPath(pen, graphpath)
                        graphpath.Reset()

                        graphpath.AddRectangle(New Rectangle(9, 9, Width - 22, Height - 22))
                        grap.DrawPath(pen, graphpath)
                        graphpath.Reset()

                    End Using
                End If

                ' ################ Create TextArea Background
                Using drawbck As New SolidBrush(TextAreaBackColor),
                      tapen As New Pen(drawbck, 5)
                    tapen.LineJoin = LineJoin.Round

                    ' With the glow, the border and fill sit inside it at insets 8 and 9; without
                    ' it they cover the whole control.
                    If DisplayGlow = True Then
                        graphpath.AddRectangle(New Rectangle(8, 8, Width - 20, Height - 20))
                        grap.DrawPath(tapen, graphpath)
                        grap.FillRectangle(drawbck, New Rectangle(9, 9, Width - 21, Height - 21))
                    Else
                        graphpath.AddRectangle(New Rectangle(0, 0, Width, Height))
                        grap.DrawPath(tapen, graphpath)
                        grap.FillRectangle(drawbck, New Rectangle(1, 1, Width - 1, Height - 1))
                    End If

                    Dim colormx As New ColorMatrix
                    ' Matrix33 multiplies every pixel's alpha when the bitmap is drawn: 1 keeps it
                    ' as painted, 0.5 halves it, and 0 hides it.
                    colormx.Matrix33 = Opacity

                    Using imgatrbs As New ImageAttributes,
                          strfrmt As New StringFormat,
                          fontbrush As New SolidBrush(FontColor)
                        imgatrbs.SetColorMatrix(colormx)

                        ' ################ Apply Message
                        strfrmt.Alignment = StringAlignment.Center
                        strfrmt.LineAlignment = StringAlignment.Center

                        ' Text is laid out in the same rectangle as the glow-case fill and centred
                        ' both ways.
                        grap.DrawString(Message, Font, fontbrush,
                                        New Rectangle(9, 9, Width - 21, Height - 21), strfrmt)

                        pe.Graphics.DrawImage(bmp, New Rectangle(0, 0, Width, Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, imgatrbs)
                    End Using

                End Using
            End Using
        Finally
            ' Releases the graphics and bitmap even when drawing throws.
            If grap IsNot Nothing Then grap.Dispose()
            bmp.Dispose()
        End Try
    End Sub
#End Region

End Class
End Namespace
