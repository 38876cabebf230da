' Wraps one parsed SVG in two documents: the original for full-color drawing and a deep copy with
' colors stripped for single-color drawing, both set up by InitSVGDoc from every constructor. The
' Draw overloads and DrawBitmap hand these documents to SVGModule, which resizes and recolors them
' in place, so the one-color copy keeps the last size and color used. DefaultSize supplies the
' size whenever no explicit size is given.
Imports Svg
Imports System.Drawing

Namespace SVG
Public Class SVGStamp
	Private _SVG As SvgDocument
	Private _oneColorSVG As SvgDocument

	Public Sub New(xDoc As System.Xml.Linq.XDocument)
		InitSVGDoc(SvgDocument.FromSvg(Of SvgDocument)(xDoc.ToString()))
	End Sub

	Public Sub New(stream As System.IO.Stream)
		InitSVGDoc(SvgDocument.Open(Of SvgDocument)(stream))
	End Sub

	Public Sub New(file As String)
		InitSVGDoc(SvgDocument.Open(file))
	End Sub

	Public ReadOnly Property IsEmpty As Boolean
		Get
			Return FullSVGDoc Is Nothing
		End Get
	End Property

	Public ReadOnly Property FullSVGDoc As SvgDocument
		Get
			Return _SVG
		End Get
	End Property

	Public ReadOnly Property OneColorSVGDoc As SvgDocument
		Get
			Return _oneColorSVG
		End Get
	End Property

	''' <summary>
	''' Unless set, this is 0 by 0, and DrawSVG then draws nothing for calls that rely on it.
	''' </summary>
	Public Property DefaultSize As Size
	Public ReadOnly Property XMLString As String
		Get
			Return SVGModule.ConvertToXMLString(_SVG)
		End Get
	End Property

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Sub Draw(g As Graphics, location As Point)
		SVGModule.DrawFullColorSVG(g, _SVG, location, DefaultSize.Width, DefaultSize.Height)
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Sub Draw(g As Graphics, location As Point, color As Color, Optional size As Integer = -1)
		Dim dx, dy As Integer
		' Any negative size falls back to DefaultSize; an explicit size is used for both axes, so
		' the drawing is square.
		If size < 0 Then
			dx = Me.DefaultSize.Width
			dy = Me.DefaultSize.Height
		Else
			dx = size
			dy=size
		End if
		SVGModule.DrawOneColorSVG(g, _oneColorSVG, location, color, dx, dy)
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Sub Draw(g As Graphics, locationF As PointF, color As Color, Optional sizeF As Single = -1)
		Dim intSize As Integer
		' Convert.ToInt32 rounds to the nearest integer with ties to even, so -1 stays -1 and uses
		' DefaultSize, while -0.4 becomes 0 and draws nothing.
		intSize = Convert.ToInt32(sizeF)
		Me.Draw(g, New Point(Convert.ToInt32(locationF.X), Convert.ToInt32(locationF.Y)), color, intSize)
	End Sub

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function DrawBitmap(color As Color, size as Integer) As Bitmap
		' The bitmap is square, with the module's usual padding of 5 pixels.
		Return SVGModule.GetBitmap(_oneColorSVG, color, size, size, 5)
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public shared Function DefaultStamp() As SVGStamp
		' Each call builds a new stamp from the embedded resource.
		Return SVGFactory.LoadDefaultStamp()
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public shared Function EmptyStamp() As SVGStamp
		Return SVGFactory.LoadEmptyStamp()
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Private Sub InitSVGDoc(svgDoc As SvgDocument)
		_SVG = svgDoc
		' The deep copy lets color stripping and later recoloring leave the full-color document
		' unchanged.
		_oneColorSVG = DirectCast(_SVG.DeepCopy(Of SvgDocument)(), SvgDocument)
		SVGModule.StripColor(_oneColorSVG)
	End Sub

End Class
End Namespace
