' Renders SvgDocument objects with System.Drawing and recolors them. The public draw calls all
' funnel into DrawSVG, which centers the drawing on a point by shifting the Graphics transform,
' writes the target size into the document, optionally repaints it in one color, draws, and
' restores the transform. StripColor and SetColor walk every descendant and change only fills and
' strokes that are not None, so unpainted parts stay unpainted. Since sizing and recoloring modify
' the document passed in, it keeps the last size and color applied.
Imports System.Drawing.Drawing2D
Imports Svg
Imports System.Drawing
Imports Svg.Transforms
Imports System.IO
Imports System.Resources
Imports System.Reflection
Imports System.Windows

Namespace SVG
Public Module SVGModule

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
	Public Function GetBitmap(ByVal svgDoc As SvgDocument, color As Color, size_x As Integer, size_y As Integer, Optional padding As Integer = 5) As Bitmap
		If svgDoc Is Nothing Then Return Nothing
		Dim bmp As Bitmap = New Bitmap(size_x, size_y)
		' Padding is subtracted once per axis, not per side: size 32 with padding 5 gives a 27 by
		' 27 image centered at (16, 16), leaving 2.5 pixels on each side.
		Dim img_size_x As Integer = size_x - padding
		Dim img_size_y As Integer = size_y - padding
		Using gfx As Graphics = System.Drawing.Graphics.FromImage(bmp)
			' Bitmaps always go through the one-color path, so the result is drawn in the given
			' color only.
			DrawOneColorSVG(gfx, svgDoc, New Point(size_x \ 2, size_y \ 2), color, img_size_x, img_size_y)
		End Using
		Return bmp
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
	Public Sub DrawFullColorSVG(g As Graphics, svgDoc As SvgDocument, location As Point, Optional size_x As Integer = 30, Optional size_y As Integer = 30)
		' Passing Nothing leaves the nullable color without a value, so DrawSVG keeps the
		' document's own colors.
		DrawSVG(g, svgDoc, location, size_x, size_y, Nothing)
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Sub DrawOneColorSVG(g As Graphics, svgDoc As SvgDocument, location As Point, fill_color As Color, Optional size_x As Integer = 30, Optional size_y As Integer = 30)
		DrawSVG(g, svgDoc, location, size_x, size_y, fill_color)
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Private Sub DrawSVG(g As Graphics, svgDoc As SvgDocument, location As Point, size_x As Integer, size_y As Integer, fill_color As System.Nullable(Of Color))
#If NO_DRAWSVG Then
		'Used to screen out referenced Svg methods and windows when not needed for certain projects
		Return
#End If
		' A zero or negative size draws nothing; for GetBitmap this happens when the size is not
		' larger than the padding.
		If svgDoc Is Nothing OrElse Not (size_x > 0) OrElse Not (size_y > 0) Then Return
		Dim drawSize As SizeF = New SizeF(size_x, size_y)
		' The current transform is kept so the centering shift below does not affect later drawing
		' on the same Graphics.
		Dim org As Drawing2D.Matrix = g.Transform
		' For location (50, 40) and size 30 by 20, the origin moves to (35, 30), so the drawing
		' covers 35 to 65 across and 30 to 50 down.
		g.TranslateTransform(location.X - (drawSize.Width / 2), location.Y - (drawSize.Height / 2))
		svgDoc.Width = CType(size_x, System.Single)
		svgDoc.Height = CType(size_y, Single)
		If fill_color.HasValue Then
			SetColor(svgDoc, fill_color.Value)
		End If
		svgDoc.Draw(g)
		g.Transform = org
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Sub StripColor(svgdoc As SvgDocument)
#If NoSVGColorStrip Then
		'Used to screen out referenced Svg methods and windows when not needed for certain projects
		Return
#End If
		For Each item As SvgElement In svgdoc.Descendants
			Dim visualElement As SvgVisualElement = TryCast(item, SvgVisualElement)
			if visualElement is Nothing Then Continue For
			' Parts with fill None keep it; all others switch to Inherit, so they take paint from
			' their ancestors instead of their own color.
			If (visualElement.Fill IsNot SvgPaintServer.None) Then
				visualElement.Fill = SvgPaintServer.Inherit
			End If

			If (visualElement.Stroke IsNot SvgPaintServer.None) Then
				visualElement.Stroke = SvgPaintServer.Inherit
			End If

		Next
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Sub SetColor(svgdoc As SvgDocument, fill_color As Color)
#If NoSVGColorStrip Then
		'Used to screen out referenced Svg methods and windows when not needed for certain projects
		Return
#End If
		' One color server is shared by every recolored element.
		Dim colorServer As SvgColourServer = New SvgColourServer(fill_color)
		For Each element As SvgElement In svgdoc.Descendants
			Dim visualElement As SvgVisualElement = TryCast(element, SvgVisualElement)
			if visualElement is Nothing Then Continue For
			If (visualElement.Fill IsNot SvgPaintServer.None) Then
				visualElement.Fill = colorServer
			End If

			' Strokes follow the same rule as fills: only parts that already have a stroke receive
			' the color.
			Dim dostroke As Boolean = visualElement.Stroke IsNot SvgPaintServer.None
			If dostroke Then
				visualElement.Stroke = colorServer
			End If

		Next
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function ConvertToXMLString(svgdoc As SvgDocument) As String
		If svgdoc Is Nothing Then
			Return Nothing
		End If
		Return SvgExtentions.GetXML(svgdoc)
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Sub CreateDefaultSVGFolder(root_folder As String)
		If Not Directory.Exists(root_folder) Then
			Directory.CreateDirectory(root_folder)
		End If
		' Runs even when the folder already exists, and File.WriteAllBytes replaces any
		' SVGIcons.zip already there.
		AddDefaultsToFolder(root_folder)
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Sub AddDefaultsToFolder(root_folder As String)
		Dim stamp_zip As String =Path.Combine(root_folder, "SVGIcons.zip")
		File.WriteAllBytes(stamp_zip, My.Resources.SVGIcons)
	End Sub

End Module
End Namespace
