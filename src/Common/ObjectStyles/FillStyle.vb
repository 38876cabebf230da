' Describes a fill as a background color plus an optional hatch bitmap tinted with a hatch color,
' and keeps a recolored copy of that hatch ready for drawing. Each setter acts only on a real
' change and then calls OnPropertyChanged. OnPropertyChanged rebuilds the cached drawing pattern
' before raising PropertyChanged, so listeners already see the new DrawingPattern. Read and Write
' share one binary layout that starts with a version number. Clone, Load and the equality
' operators copy or compare the same three values.
Imports iRing.Utilities.Colors
Imports iRing.Utilities.EqualityComparers
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Utilities
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.TypeConversion
Imports iRing.Aegis.Base
Imports System.IO

Namespace Common.ObjectStyles
	<TypeConverter(GetType(GenericTypeConverter(Of LineStyle2))), LicenseProvider(GetType(j.gg))> _
	Public Class FillStyle
		Implements INotifyPropertyChanged
		Implements IStreamable
		Implements IBindableObject

#Region " Member Variables "
		''' <summary>
		''' Each PI_ constant is the property name sent in PropertyChanged for its property.
		''' </summary>
		Public Const PI_BACKGROUND_COLOR As String = "BackgroundColor"
		Private _backgroundColor As Color

		Public Const PI_HATCH_COLOR As String = "HatchColor"
		Private _hatchColor As Color
		Public Const PI_HATCH_PATTERN As String = "HatchPattern"
		Private _hatchPattern As Bitmap

		''' <summary>
		''' Cached result of ProcessHatchPattern for the current hatch color and pattern; it stays
		''' Nothing until it is first read or a property changes.
		''' </summary>
		Private _drawingPattern As Bitmap
#End Region

#Region " Constructors "
		''' <summary>
		''' Runs once, before the type is first used; LicenseManager.Validate throws when no valid
		''' license is granted, which leaves the type unusable.
		''' </summary>
		Shared Sub New()
			LicenseManager.Validate(GetType(FillStyle))
		End Sub

		Public Sub New()
		End Sub

		''' <summary>
		''' Fills the new instance from data in the layout Write produces; values go through the
		''' setters, so events fire and the cache is rebuilt.
		''' </summary>
		Public Sub New(ByVal inputStream As System.IO.Stream)
			Read(inputStream)
		End Sub
#End Region

#Region " Properties "
		Public Property BackgroundColor() As Color
			Get
				Return _backgroundColor
			End Get
			Set(ByVal value As Color)
				If _backgroundColor <> value Then
					_backgroundColor = value
					OnPropertyChanged(PI_BACKGROUND_COLOR)
				End If
			End Set
		End Property

		Public Property HatchColor() As Color
			Get
				Return _hatchColor
			End Get
			Set(ByVal value As Color)
				If _hatchColor <> value Then
					_hatchColor = value
					OnPropertyChanged(PI_HATCH_COLOR)
				End If
			End Set
		End Property

		Public Property HatchPattern() As Bitmap
			Get
				Return _hatchPattern
			End Get
			Set(ByVal value As Bitmap)
				' Bitmaps are compared with BitmapEqualityComparer rather than by reference, so
				' assigning one it judges equal raises no event.
				If Not EqualityComparers.BitmapEqualityComparer.Equals(_hatchPattern, value) Then
					_hatchPattern = value
					OnPropertyChanged(PI_HATCH_PATTERN)
				End If
			End Set
		End Property

		Public ReadOnly Property DrawingPattern() As Bitmap
			Get
				' Built lazily on first read; after that, OnPropertyChanged keeps it current.
				If _drawingPattern Is Nothing Then
					_drawingPattern = ProcessHatchPattern(HatchColor, HatchPattern)
				End If
				Return _drawingPattern
			End Get
		End Property

		Public ReadOnly Property isFilled() As Boolean
			Get
				Dim current_color As Color

				current_color = BackgroundColor
				' Filled when the background is at all opaque, or when a hatch exists and its
				' color is opaque; for example, a transparent background with a hatch and a hatch
				' alpha of 255 counts as filled.
				If current_color.A > 0 Then
					Return True
				Else
					If HatchPattern IsNot Nothing Then
						current_color = HatchColor
						If current_color.A > 0 Then
							Return True
						End If
					End If
					Return False
				End If
			End Get
		End Property
#End Region

#Region " Events "
		Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region " Methods (Public) "
		Public Overloads Shared Function Equals(ByVal x As FillStyle, ByVal y As FillStyle) As Boolean
			' Two Nothings are equal; exactly one Nothing is unequal. The checks below then stop
			' at the first differing value: background, then hatch color, then pattern.
			If (x Is Nothing) And (y Is Nothing) Then
				Return True
			Else
				If x Is y Then
					Return True
				Else
					If (x Is Nothing) Xor (y Is Nothing) Then
						Return False
					Else
						Dim backgroundColorDiffers As Boolean = Not ColorUtilities.Equals(x.BackgroundColor, y.BackgroundColor)
						If backgroundColorDiffers Then
							Return False
						End If

						Dim hatchColorDiffers As Boolean = Not ColorUtilities.Equals(x.HatchColor, y.HatchColor)
						If hatchColorDiffers Then
							Return False
						End If

						Dim bitmaps_differ As Boolean = Not EqualityComparers.BitmapEqualityComparer.Equals(x.HatchPattern, y.HatchPattern)
						If bitmaps_differ Then
							Return False
						Else
							Return True
						End If
					End If
				End If
			End If
		End Function


		Public Overloads Shared Operator =(ByVal val1 As FillStyle, ByVal val2 As FillStyle) As Boolean
			Return (FillStyle.Equals(val1, val2))
		End Operator


		Public Overloads Shared Operator <>(ByVal val1 As FillStyle, ByVal val2 As FillStyle) As Boolean
			Return (Not FillStyle.Equals(val1, val2))
		End Operator

		Public Overrides Function ToString() As String
			Return aa.strings.str_Fill_Style
		End Function

		Public Shared Function ProcessHatchPattern(ByVal hatch_color As Color, ByVal hatch As Bitmap) As Bitmap
			If hatch Is Nothing Then
				Return Nothing
			Else
				' Works on a copy, so the caller's bitmap is not altered.
				Dim bitmap_result As Bitmap = New Bitmap(hatch)

				' Set color of every pixel in bitmap - except transparent pixels
				Dim width As Integer = bitmap_result.Width
				Dim height As Integer = bitmap_result.Height
				Dim result As Bitmap = New Bitmap(width, height)
				Dim g_result As Graphics = Graphics.FromImage(result)
				For x As Integer = 0 To width - 1
					For y As Integer = 0 To height - 1
						' FromArgb(alpha, color) keeps this pixel's alpha and takes hatch_color's
						' RGB; a pixel with alpha 128 and a red hatch becomes ARGB (128,255,0,0).
						bitmap_result.SetPixel(x, y, Color.FromArgb(bitmap_result.GetPixel(x, y).A, hatch_color))
					Next
				Next

				' With a fully transparent hatch color, the result stays a blank bitmap the size
				' of the hatch.
				If hatch_color.A > 0 Then
					g_result.DrawImage(bitmap_result, 0, 0)
				End If
				Return result
			End If
		End Function


		Public Shared Function BitmapFromHatchStyle(ByVal hatching As HatchStyle) As Bitmap
			Dim bmp As Bitmap
			' Draws a 32x32 black hatch on a transparent ground; Tag keeps the HatchStyle so
			' callers can tell which style made it.
			bmp = New Bitmap(32, 32)
			Dim white As Color = Color.Black
			Dim gfx As Graphics = Graphics.FromImage(bmp)
			Using brush As New HatchBrush(hatching, white, System.Drawing.Color.Transparent)
				gfx.FillRectangle(brush, 0, 0, 32, 32)
			End Using
			bmp.Tag = hatching
			Return bmp
		End Function

		Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read
			Dim reader As BinaryReader = New BinaryReader(inputStream)
			Dim version As Integer = reader.ReadInt32
			VersionHelpers.CheckVersion(CURRENT_VERSION, version, Me.GetType.Name)
			With reader
				' Fields are read in the order Write emits them; the flag says whether an image
				' follows.
				If version >= 1 Then
					Me.BackgroundColor = .ReadColor
					Me.HatchColor = .ReadColor
					If .ReadBoolean Then
						Me.HatchPattern = New Bitmap(.ReadImage)
					End If
				End If
			End With
		End Sub

		Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
			Dim writer As BinaryWriter = New BinaryWriter(outputStream)
			' Layout: version Int32, background color, hatch color, a hatch-present Boolean, then
			' the image only when that flag is True.
			writer.Write(CURRENT_VERSION)
			With writer
				.Write(Me.BackgroundColor)
				.Write(Me.HatchColor)
				.Write(Me.HatchPattern IsNot Nothing)
				If Me.HatchPattern IsNot Nothing Then
					.Write(CType(Me.HatchPattern, Image))
				End If
			End With
		End Sub

		Public Function Clone() As FillStyle
			Dim result As FillStyle

			' Clone value
			result = New FillStyle()
			With result
				.BackgroundColor = Me.BackgroundColor
				.HatchColor = Me.HatchColor
				' Assigned by reference, so the clone and the original share one Bitmap.
				.HatchPattern = Me.HatchPattern
			End With

			Return result
		End Function

		Public Function CloneBindableObject() As IBindableObject Implements IBindableObject.Clone
			Return CType(Clone(), IBindableObject)
		End Function

		Public Sub Load(ByVal item As IBindableObject) Implements IBindableObject.Load
			' Nothing, or any object that is not a FillStyle, is ignored.
			Dim value As FillStyle = TryCast(item, FillStyle)
			Dim is_nothing As Boolean = value Is Nothing
			If is_nothing Then Return

			Me.BackgroundColor = value.BackgroundColor
			Me.HatchColor = value.HatchColor
			Me.HatchPattern = value.HatchPattern
		End Sub

		Public Sub OnPropertyChanged(ByVal propertyName As String)
			' Rebuilt on every change, so the cache always matches HatchColor and HatchPattern
			' when handlers run.
			_drawingPattern = ProcessHatchPattern(HatchColor, HatchPattern)

			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End Sub

#End Region

#Region " Member Variables "
		''' <summary>
		''' Written first by Write and checked by Read against the stored value.
		''' </summary>
		Private Const CURRENT_VERSION As Integer = 1
#End Region
	End Class
End Namespace
