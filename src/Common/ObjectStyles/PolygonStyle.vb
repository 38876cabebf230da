' Describes a polygon's drawing style, made of an outline line style, a fill style and a text
' label. Flat color, thickness, dash and hatch properties forward to those parts. Handlers
' attached in the setters relay each part's PropertyChanged through this object's own event.
' Styles persist as a version-tagged binary record. Read accepts the old flat layouts (versions
' 1–2) and the nested layout (3 and up, with the label from 4), Write emits version 4, and Clone
' round-trips through a memory stream.
#Region " Imports "

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports iRing.Utilities.EqualityComparers
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.String

#End Region

Namespace Common.ObjectStyles

	<LicenseProvider(GetType(ProductLicenseProvider))>
	Partial Public Class PolygonStyle
		Implements INotifyPropertyChanged, IStreamable, IBindableObject

		''' <summary>
		''' Backing fields stay Nothing until a getter creates a default or a setter or Read assigns
		''' one.
		''' </summary>
		Private _outline As LineStyle2
		Private _fill As FillStyle
		Private _label As TextLabel

		''' <summary>
		''' Used as the PropertyName when a whole part is replaced, as opposed to a change inside a
		''' part.
		''' </summary>
		Public Const PI_OUTLINE As String = "Outline"
		Public Const PI_FILL_STYLE As String = "Fill"
		Public Const PI_TEXT_LABEL As String = "Label"

#Region " Events "

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

		''' <summary>
		''' Written first by Write and checked against the stored version by Read.
		''' </summary>
		Private Const CURRENT_VERSION As Integer = 4

		''' <summary>
		''' LicenseManager.Validate throws when no valid license is granted, so the type cannot
		''' initialize without one.
		''' </summary>
		Shared Sub New()
			LicenseManager.Validate(GetType(PolygonStyle))
		End Sub

		Public Sub New()
		End Sub

		Public Sub New(ByVal inputStream As IO.Stream)
			Read(inputStream)
		End Sub

#Region " Event Handlers "

		''' <summary>
		''' Passes on the part's own sender and args, so listeners see the nested object and its
		''' property name rather than this style.
		''' </summary>
		Public Sub OutlineChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
			RaiseEvent PropertyChanged(sender, e)
		End Sub

		Public Sub FillChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
			RaiseEvent PropertyChanged(sender, e)
		End Sub

		Public Sub TextLabelChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
			RaiseEvent PropertyChanged(sender, e)
		End Sub

#End Region

#Region " Public Properties "

		Public Property Outline() As LineStyle2
			Get
				If _outline Is Nothing Then
					_outline = New LineStyle2(Color.Black, 1, DashStyle.Solid)
				End If
				Return _outline
			End Get
			Set(ByVal value As LineStyle2)
				' The event is raised after the new outline is stored, and only if an outline existed.
				If _outline Is value Then
					Exit Property
				End If
				Dim hadOutline As Boolean = _outline IsNot Nothing
				If hadOutline Then
					RemoveHandler _outline.PropertyChanged, AddressOf OutlineChangedHandler
				End If
				_outline = value
				If _outline IsNot Nothing Then
					AddHandler _outline.PropertyChanged, AddressOf OutlineChangedHandler
				End If
				If hadOutline Then
					RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PI_OUTLINE))
				End If
			End Set
		End Property

		''' <summary>
		''' No event is raised here directly; setting mutates the current outline, created as black,
		''' 1, solid if absent, and any notification comes from that object.
		''' </summary>
		Public Property OutlineColor() As Color
			Get
				Return Outline.Color
			End Get
			Set(ByVal value As Color)
				If Outline.Color = value Then
					Exit Property
				End If
				Outline.Color = value
			End Set
		End Property

		Public Property OutlineThickness() As Single
			Get
				Return Outline.Thickness
			End Get
			Set(ByVal value As Single)
				If Outline.Thickness = value Then
					Exit Property
				End If
				Outline.Thickness = value
			End Set
		End Property

		Public Property OutlineStyle() As DashStyle
			Get
				Return Outline.DashStyle
			End Get
			Set(ByVal value As DashStyle)
				If Outline.DashStyle = value Then
					Exit Property
				End If
				Outline.DashStyle = value
			End Set
		End Property

		Public Property Fill() As FillStyle
			Get
				' Goes through the setter so the handler is attached; since no fill existed, no
				' event is raised.
				If _fill Is Nothing Then
					Me.Fill = New FillStyle
				End If
				Return _fill
			End Get
			Set(ByVal value As FillStyle)
				If _fill Is value Then
					Exit Property
				End If
				Dim hadFill As Boolean = _fill IsNot Nothing
				If hadFill Then
					RemoveHandler _fill.PropertyChanged, AddressOf FillChangedHandler
				End If
				_fill = value
				If _fill IsNot Nothing Then
					AddHandler _fill.PropertyChanged, AddressOf FillChangedHandler
				End If
				If hadFill Then
					RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PI_FILL_STYLE))
				End If
			End Set
		End Property

		Public Property HatchColor() As Color
			Get
				Return Fill.HatchColor
			End Get
			Set(ByVal value As Color)
				If Fill.HatchColor = value Then
					Exit Property
				End If
				Fill.HatchColor = value
			End Set
		End Property

		Public Property BackgroundColor() As Color
			Get
				Return Fill.BackgroundColor
			End Get
			Set(ByVal value As Color)
				If Fill.BackgroundColor = value Then
					Exit Property
				End If
				Fill.BackgroundColor = value
			End Set
		End Property

		Public Property Hatch() As Bitmap
			Get
				Return Fill.HatchPattern
			End Get
			Set(ByVal value As Bitmap)
				' Bitmaps are compared by the comparer rather than by reference, so assigning an
				' equivalent pattern is skipped.
				If EqualityComparers.BitmapEqualityComparer.Equals(Fill.HatchPattern, value) Then
					Exit Property
				End If
				Fill.HatchPattern = value
			End Set
		End Property

		Public Property Label() As TextLabel
			Get
				If _label Is Nothing Then
					_label = New TextLabel
					AddHandler _label.PropertyChanged, AddressOf TextLabelChangedHandler
				End If
				Return _label
			End Get
			Set(ByVal value As TextLabel)
				' Uses Object.Equals, so an instance TextLabel considers equal to the current one
				' is not swapped.
				If Object.Equals(value, _label) Then
					Exit Property
				End If
				If _label IsNot Nothing Then
					RemoveHandler _label.PropertyChanged, AddressOf TextLabelChangedHandler
				End If
				_label = value
				If _label IsNot Nothing Then
					AddHandler _label.PropertyChanged, AddressOf TextLabelChangedHandler
				End If
				' Unlike Outline and Fill, the event depends on the new value: assigning Nothing
				' raises nothing, while replacing Nothing with a label does.
				If _label IsNot Nothing Then
					RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PI_TEXT_LABEL))
				End If
			End Set
		End Property

#End Region

		Public Sub Read(ByVal inputStream As IO.Stream) Implements IStreamable.Read
			Dim reader As New IO.BinaryReader(inputStream)
			Dim readVersion As Integer = reader.ReadInt32()
			VersionHelpers.CheckVersion(CURRENT_VERSION, readVersion, Me.GetType.Name)
			With reader
				' Flat layout order: outline color, a flag plus dash style, thickness, background
				' color, hatch color, then a flag plus hatch.
				If readVersion = 1 Or readVersion = 2 Then
					Me.OutlineColor = .ReadColor()
					If .ReadBoolean() Then
						Me.OutlineStyle = .ReadInt32()
					End If
					Me.OutlineThickness = .ReadSingle()
					Me.BackgroundColor = .ReadColor()
					Me.HatchColor = .ReadColor()
					If .ReadBoolean() Then
						' Version 1 stored a HatchStyle value that is converted to a bitmap;
						' version 2 stored an image, copied into a new Bitmap so the read image
						' can be disposed.
						If readVersion = 1 Then
							Dim readHatchStyle As HatchStyle = .ReadInt32()
							Hatch = FillStyle.BitmapFromHatchStyle(readHatchStyle)
						ElseIf readVersion = 2 Then
							Using readImage As Image = .ReadImage()
								Hatch = New Bitmap(readImage)
							End Using
						End If
					End If
				ElseIf readVersion >= 3 Then
					If .ReadBoolean() Then
						Me.Fill = New FillStyle(inputStream)
					End If
					If .ReadBoolean() Then
						Me.Outline = New LineStyle2(inputStream)
					End If
					' Records older than 4 carry no label, leaving the label to its lazily created
					' default.
					If readVersion >= 4 Then
						If .ReadBoolean() Then
							Me.Label = New TextLabel(inputStream)
						End If
					End If

				End If
			End With
		End Sub

		''' <summary>
		''' saveAsReleaseVersion is only passed on to the parts; this record's own version is always
		''' CURRENT_VERSION.
		''' </summary>
		Public Sub Write(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
			Dim writer As New IO.BinaryWriter(outputStream)
			writer.Write(CURRENT_VERSION)

			With writer
				' Flag-then-record pairs in the same order Read expects: fill, outline, label. The
				' getters create defaults, so each flag here is True.
				.Write(Fill IsNot Nothing)
				If Fill IsNot Nothing Then Fill.Write(outputStream, saveAsReleaseVersion)
				.Write(Outline IsNot Nothing)
				If Outline IsNot Nothing Then Outline.Write(outputStream, saveAsReleaseVersion)
				.Write(Label IsNot Nothing)
				If Label IsNot Nothing Then Label.Write(outputStream, saveAsReleaseVersion)

			End With
		End Sub
#Region "CloneBindableObject"
		Public Function CloneBindableObject() As IBindableObject _
			Implements IBindableObject.Clone
			Return Me.Clone()
		End Function

#End Region
		Public Function Clone() As PolygonStyle
			' Deep copy by serializing and reading back; the copy's parts are new objects wired
			' through the setters during Read.
			Dim memStream As New IO.MemoryStream
			Me.Write(memStream, 1000)
			memStream.Seek(0, IO.SeekOrigin.Begin)
			Return New PolygonStyle(memStream)
		End Function

		''' <summary>
		''' Works through the flat properties, so it mutates the existing parts; outline color and
		''' label are left as they are.
		''' </summary>
		Public Sub ResetToDefault()
			Me.BackgroundColor = Color.Transparent
			Me.HatchColor = Color.Transparent
			Me.OutlineThickness = 1
			Me.OutlineStyle = DashStyle.Solid
			Me.Hatch = Nothing
		End Sub

		''' <summary>
		''' Only colors and hatch are cleared; the outline keeps its default thickness 1 and solid
		''' dash.
		''' </summary>
		Public Shared Function Invisible() As PolygonStyle
			Return New PolygonStyle With {.BackgroundColor = Color.Transparent, .HatchColor = Color.Transparent, .OutlineColor = Color.Transparent, .Hatch = Nothing}
		End Function

#Region " Equals, GetHashCode "

		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			If Me Is obj Then
				Return True
			End If

			' Requires the exact runtime type, so a subclass instance never equals a base
			' instance.
			If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then
				Return False
			End If

			Dim ps As PolygonStyle = CType(obj, PolygonStyle)

			' Compared through the getters, so a missing part on either side is compared as its
			' default.
			If Not Object.Equals(Outline, ps.Outline) Then
				Return False
			End If

			If Not FillStyle.Equals(Fill, ps.Fill) Then
				Return False
			End If

			If Not Object.Equals(Label, ps.Label) Then
				Return False
			End If

			Return True
		End Function

		Public Overrides Function GetHashCode() As Integer
			Return iRing.Utilities.HashCodes.CreateHashCode()
		End Function

#End Region

		''' <summary>
		''' Copies values into the existing parts instead of replacing them, so the relay handlers
		''' stay attached; input that is not a PolygonStyle is ignored.
		''' </summary>
		Public Sub Load(ByVal item As IBindableObject) Implements IBindableObject.Load
			Dim val As PolygonStyle = TryCast(item, PolygonStyle)
			Dim isMissing As Boolean = val Is Nothing
			If isMissing Then
				Exit Sub
			End If
			Fill.Load(val.Fill)
			Label.Load(val.Label)
			Outline.Load(val.Outline)
		End Sub

	End Class

End Namespace
