' A group box whose caption is a check box: the check box sits on the top edge, and toggling it
' enables or disables every other child control, repaints the frame, and reports the change both
' as an INotifyPropertyChanged "Checked" notification for data binding and as the CheckChanged
' event. Checked and TitleText read and write the inner check box directly and hold no state of
' their own. OnPaint draws a square or rounded border starting half the check box's height down,
' clipped so it never crosses the check box.
Imports System.ComponentModel


Namespace Common.BindingComponents
   <Designer(GetType(System.Windows.Forms.Design.ParentControlDesigner))> _
   Partial Public Class CheckedGroupBox2
      Implements INotifyPropertyChanged

      Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

      Protected Sub OnPropertyChanged(ByVal propertyName As String)
         RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
      End Sub

      ''' <summary>
      ''' Raised after the children have been enabled or disabled; the sender passed on is the inner
      ''' check box, not this group box.
      ''' </summary>
      Public Event CheckChanged(ByVal Sender As System.Object, ByVal e As System.EventArgs)

      ''' <summary>
      ''' Builds the title check box, checked, and wires its handlers.
      ''' </summary>
      Public Sub New()
         InitializeComponent()
         ' Location (8, 0) puts the check box on the top edge, and OnPaint uses its Location and
         ' Size to place the border and the clipping hole. Starting checked leaves the contained
         ' controls enabled until the user unchecks it.
         m_Checkbox = New CheckBox With {.AutoSize = True, .Location = New Point(8, 0), .Checked = True}
         AddHandler m_Checkbox.CheckedChanged, AddressOf Handle_CheckedChanged
         AddHandler m_Checkbox.Click, AddressOf Handle_Click
         ' Adding it to Controls makes it drawn and clickable; FixTabOrder skips it by reference
         ' so it stays usable while unchecked.
         Controls.Add(m_Checkbox)
      End Sub

      <System.ComponentModel.Category("Custom"), _
      System.ComponentModel.DisplayName("Checked"), _
      System.ComponentModel.DefaultValue("Checked"), _
      System.ComponentModel.Description("Whether the check box is checked or not.")> _
      Public Property Checked() As Boolean
         Get
            Return m_Checkbox.Checked
         End Get
         Set(ByVal value As Boolean)
            m_Checkbox.Checked = value
         End Set
      End Property

      <System.ComponentModel.Category("Custom"), _
      System.ComponentModel.DisplayName("Title Text"), _
      System.ComponentModel.Description("The text to display in the title check box.")> _
      Public Property TitleText() As String
         Get
            Return m_Checkbox.Text
         End Get
         Set(ByVal value As String)
            m_Checkbox.Text = value
         End Set
      End Property

      <Browsable(False)> _
      Public Property CheckBox() As CheckBox
         Get
            Return m_Checkbox
         End Get
         Set(ByVal value As CheckBox)
            ' Assigning a new check box only swaps the reference; the handlers and the Controls
            ' entry set up in New stay with the previous instance.
            m_Checkbox = value
         End Set
      End Property

      Private m_BorderColor As Color
      <Category("Custom"), _
      Description("The color the border will be drawn in."), _
      DisplayName("Border Color"), _
      RefreshProperties(RefreshProperties.All)> _
      Public Property BorderColor() As Color
         Get
            Return m_BorderColor
         End Get
         Set(ByVal value As Color)
            ' Only a real change triggers a repaint.
            If m_BorderColor <> value Then
               m_BorderColor = value
               Invalidate()
            End If
         End Set
      End Property

      Private m_DrawCurvedCorners As Boolean
      <Category("Custom"), _
      Description("Indicates whether the border corners will be square or rounded."), _
      DisplayName("Draw Curved Border Corners"), _
      RefreshProperties(RefreshProperties.All)> _
      Public Property DrawCurvedCorners() As Boolean
         Get
            Return m_DrawCurvedCorners
         End Get
         Set(ByVal value As Boolean)
            If m_DrawCurvedCorners <> value Then
               m_DrawCurvedCorners = value
               Invalidate()
            End If
         End Set
      End Property

      Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
         MyBase.OnPaint(e)
         Dim rect As Rectangle = Me.ClientRectangle
         ' Integer division: a 17-pixel-high check box gives half = 8, so on a 200x100 client area
         ' the border rectangle becomes (0, 8, 200, 92), its top line running through the middle
         ' of the title.
         Dim half As Integer = Me.m_Checkbox.Height \ 2 'Put the border under the checkbox.
         rect.Location = New Point(0, half)
         rect.Height -= half
         e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
         Dim sTextSize As SizeF = e.Graphics.MeasureString(Me.m_Checkbox.Text, Me.m_Checkbox.Font)

         Dim pnt As Point = Me.m_Checkbox.Location

         Dim drawcheckCheckedGroupBox2 As New RectangleF(pnt.X, pnt.Y, Me.m_Checkbox.Size.Width, Me.m_Checkbox.Size.Height)

         ' Cutting the check box's bounds out of the clip keeps the border from being painted
         ' across the title; the Region can be disposed at once because ExcludeClip has already
         ' applied it.
         Dim checkBoxRegion As New Region(drawcheckCheckedGroupBox2)
         e.Graphics.ExcludeClip(checkBoxRegion)
         checkBoxRegion.Dispose()

         If Not Me.DrawCurvedCorners Then
            ControlPaint.DrawBorder(e.Graphics, rect, m_BorderColor, ButtonBorderStyle.Solid)
         Else
            Dim borderPen As Pen = New Pen(m_BorderColor)
            Try
               ' Shrinking one pixel per side, then the (-1, -1) shift in DrawRoundedRectangle,
               ' turns (0, 8, 200, 92) into (1, 9, 198, 90) and then (0, 8, 198, 90), keeping the
               ' right and bottom edges inside the client area.
               rect.Inflate(-1, -1)
               ' 12 is the arc diameter, so each corner is rounded with a 6-pixel radius.
               Using borderPath As Drawing2D.GraphicsPath = Me.DrawRoundedRectangle(rect, 12)
                  e.Graphics.DrawPath(borderPen, borderPath)
               End Using
            Finally
               If borderPen IsNot Nothing Then
                  borderPen.Dispose()
               End If
            End Try
         End If
      End Sub

      ''' <summary>
      ''' Builds a closed path of four quarter-circle arcs of diameter curve, clockwise from the
      ''' top-left (start 180°) through top-right, bottom-right and bottom-left; GraphicsPath joins
      ''' consecutive arcs with straight lines to form the sides. The input rectangle is copied and
      ''' moved up and left one pixel. The caller must dispose the returned path.
      ''' </summary>
      Public Function DrawRoundedRectangle(ByVal rect As Rectangle, _
                                           ByVal curve As Int32) As Drawing2D.GraphicsPath
         Dim rectCopy As Rectangle = New Rectangle(rect.Location, rect.Size)
         rectCopy.X -= 1
         rectCopy.Y -= 1
         Dim p As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
         With p
            .AddArc(rectCopy.X, rectCopy.Y, curve, curve, 180, 90)
            .AddArc(rectCopy.X + rectCopy.Width - curve, rectCopy.Y, _
                    curve, curve, 270, 90)
            .AddArc(rectCopy.X + rectCopy.Width - curve, rectCopy.Y + rectCopy.Height - curve, _
                    curve, curve, 0, 90)
            .AddArc(rectCopy.X, rectCopy.Y + rectCopy.Height - curve, _
                    curve, curve, 90, 90)
            .CloseFigure()
        End With
        Return p
      End Function

      ''' <summary>
      ''' Sets every child except the title check box to Enabled when checked and disabled when
      ''' unchecked; TryCast guards the conversion from Object.
      ''' </summary>
      Private Sub FixTabOrder()
         Dim ctl As Control
         For Each o As Object In Me.Controls
            ctl = TryCast(o, Control)
            If ctl IsNot Nothing AndAlso Not ctl Is m_Checkbox Then
               ctl.Enabled = m_Checkbox.Checked
            End If
         Next
      End Sub

      ''' <summary>
      ''' Children are enabled or disabled before the repaint and before listeners are told, so
      ''' PropertyChanged and CheckChanged handlers already see the new Enabled states.
      ''' </summary>
      Private Sub Handle_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
         FixTabOrder()
         Me.Invalidate()
         Me.OnPropertyChanged("Checked")
         RaiseEvent CheckChanged(sender, e)
      End Sub

      ''' <summary>
      ''' Having no parameters is allowed by VB's relaxed delegate conversion for the Click handler;
      ''' it re-applies the enabled state after a click.
      ''' </summary>
      Private Sub Handle_Click()
         FixTabOrder()
      End Sub
   End Class
End Namespace
