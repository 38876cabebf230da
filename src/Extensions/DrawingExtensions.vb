Namespace Extensions
''' <summary>
''' Guards that skip drawing instead of passing NaN, infinite or degenerate geometry to GDI+.
''' </summary>
Public Module DrawingExtensions
#Region " Public Methods "

	''' <summary>
	''' <para>Indicates whether the specified rectangle exists and has both height and width.</para>
	''' </summary>
	''' <returns>
	''' <para><c>true</c> if both the <see cref="Rectangle.Height"/> and <see cref="Rectangle.Width"/> properties of the specified rectangle are greater than
	''' zero; <c>false</c> otherwise.</para>
	''' </returns>
	''' <param name="r">The <see cref="Rectangle"/> to evaluate</param>
    Public Function isValid(ByVal r As Rectangle) As Boolean
        ' Sizes are integers, so at least 1 means greater than zero; negative sizes are invalid.
        Return If((r.Width >= 1 AndAlso r.Height >= 1), True, False)
    End Function

	''' <summary>
	''' <para>Indicates whether the specified rectangle exists and has both height and width.</para>
	''' </summary>
	''' <returns>
	''' <para><c>false</c> if the <see cref="RectangleF.Height"/> or <see cref="RectangleF.Width"/> property of the specified rectangle is 
	''' less than 0.0001; <c>true</c> otherwise.</para>
	''' </returns>
	''' <param name="r">The <see cref="RectangleF"/> to evaluate</param><remarks>Added due to mysterious <see cref="OutOfMemoryException"/> thrown by System.Drawing.TextureBrush due to bizarrely tiny, non-zero rectangles.</remarks>
    Public Function isValid(ByVal r As RectangleF) As Boolean
        ' A width or height below 0.0001, negatives included, counts as invalid.
        Return If((r.Width < 0.0001 OrElse r.Height < 0.0001), False, True)
    End Function

	''' <summary>
	''' <para>Indicates whether the <see cref="PointF.X"/> and <see cref="PointF.Y"/> values of the specified point exist and are valid.</para>
	''' </summary>
	''' <returns>
	''' <para><c>true</c> if both the <see cref="PointF.X"/> and <see cref="PointF.Y"/> properties of the specified point are valid numbers; <c>false</c> otherwise.</para>
	''' </returns>
	''' <param name="pt">The <see cref="PointF"/> to evaluate</param><remarks>Checks for <see cref="Double.NaN"/> values usually causing <see cref="NotFiniteNumberException"/>s in <see cref="Drawing2D.GraphicsPath"/> and <see cref="Drawing2D.Matrix"/> calls.</remarks>
    Public Function isValid(ByVal pt As PointF) As Boolean
        Dim x_is_valid As Boolean = True
        Dim y_is_valid As Boolean = True

		' NaN and infinity both reject a coordinate, e.g. (1, +∞) is invalid.
		x_is_valid = If(Double.IsNaN(pt.X), False, x_is_valid)
        x_is_valid = If(Double.IsInfinity(pt.X), False, x_is_valid)

        y_is_valid = If(Double.IsNaN(pt.Y), False, y_is_valid)
        y_is_valid = If(Double.IsInfinity(pt.Y), False, y_is_valid)

        Return x_is_valid AndAlso y_is_valid
    End Function

	''' <summary>
	''' Draws a line between two PointF elements.  This helps with a GDI bug in .net
	''' </summary>
	''' <param name="g">GDI System.Drawing.Graphics to draw on</param>
	''' <param name="pen">The pen descriptor.</param>
	''' <param name="pt1">coordinate for the first point to draw from.</param>
	''' <param name="pt2">coordinate for the second point to draw to</param>
	Public Sub DrawLineWithinReason(ByVal g As Graphics, ByVal pen As Pen, ByVal pt1 As PointF, ByVal pt2 As PointF)
        ' Returns without drawing rather than throwing when the Graphics or Pen is Nothing.
        If g Is Nothing OrElse pen Is Nothing Then Return

		Dim parameters As Single() = New Single() {pt1.X, pt1.Y, pt2.X, pt2.Y}

		For ix As Integer = 0 To parameters.Length - 1
			Dim val As Single = parameters(ix)
			' One bad coordinate skips the whole line; nothing is partly drawn.
			If Double.IsNaN(val) OrElse Double.IsInfinity(val) Then Return
			' Coordinates beyond ±1e9 also skip the line, e.g. an X of 2e9.
			If Math.Abs(val) > 1000000000 Then Return
		Next
		g.DrawLine(pen, pt1, pt2)
		
	End Sub


	''' <summary>
    ''' Draws a polygon.  Checks for NaN.
    ''' </summary>
    Public Sub SafeDrawPolygon(ByVal g As Graphics, ByVal pen As Pen, ByVal points As PointF())
        ' Nothing or fewer than two points draws nothing.
        If points Is Nothing OrElse points.Count < 2 Then Return

		For Each p As PointF In points
			' One invalid point cancels the whole polygon.
			If Not isValid(p) Then Return
		Next

		g.DrawPolygon(pen, points)
	End Sub

	''' <summary>
	''' Takes 3 points and determines whether or not they are within a line.
	''' </summary>
	''' <remarks>http://stackoverflow.com/questions/13497246/how-to-determine-if-three-points-lay-on-the-same-line</remarks>
	Public Function IsColinear(ByVal a As PointF, ByVal b As PointF, ByVal c As PointF) As Boolean
        ' Compares the two cross-product terms with exact equality and no tolerance. For (0,0),
        ' (1,1), (2,2) this gives 1*2 = 2*1, so true.
        Return ((b.X - a.X) * (c.Y - a.Y) = (c.X - a.X) * (b.Y - a.Y))
    End Function

#End Region

End Module
End Namespace
