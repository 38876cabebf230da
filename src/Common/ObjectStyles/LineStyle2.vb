' Holds a line's color, thickness and dash style, announcing each real change through
' PropertyChanged and persisting the three values to a binary stream. Write emits a version
' integer followed by color, dash style and thickness, and Read consumes them in that same order
' after checking the version, assigning fields directly so no change events fire. Clone
' round-trips through a memory stream using Write and then the stream constructor, so a new field
' must be added to both Read and Write to survive cloning. Load copies another instance through
' the property setters, raising events only for values that differ.
Imports System.ComponentModel
Imports iRing.Utilities
Imports iRing.Utilities.Colors
Imports System.Drawing.Drawing2D
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.TypeConversion

Namespace Common.ObjectStyles
	<TypeConverter(GetType(GenericTypeConverter(Of LineStyle2)))> _
<LicenseProvider(GetType(licLCSDT))> Partial Public Class LineStyle2
		Implements INotifyPropertyChanged
		Implements IStreamable
		Implements IBindableObject

		''' <summary>
		''' The license is validated once, when the type is first used, before any instance can be
		''' built.
		''' </summary>
		Shared Sub New()
			LicenseManager.Validate(GetType(LineStyle2))
		End Sub

		Public Sub New()
		End Sub

		Public Sub New(ByVal color As System.Drawing.Color, ByVal thickness As Single, ByVal dashStyle As System.Drawing.Drawing2D.DashStyle)
			_Color = color
			_Thickness = thickness
			_DashStyle = dashStyle
		End Sub

		''' <summary>
		''' Reads from the stream's current position, so the caller must position it at the start of
		''' a record written by Write.
		''' </summary>
		Public Sub New(ByVal inputStream As System.IO.Stream)
			Read(inputStream)
		End Sub

		Private _Color As System.Drawing.Color
		Public Const PI_COLOR As String = "Color"
		Public Property Color() As System.Drawing.Color
			Get
				Return _Color
			End Get
			Set(ByVal value As System.Drawing.Color)


				' Compares with ColorUtilities.Equals rather than =, and raises PropertyChanged
				' only when that reports a difference.
				If ColorUtilities.Equals(_Color, value) = False Then
					_Color = value
					OnPropertyChanged(GetPropertyName(Function() Me.Color))
				End If
			End Set
		End Property

		Private _Thickness As Single
		Public Const PI_THICKNESS As String = "Thickness"
		Public Property Thickness() As Single
			Get
				Return _Thickness
			End Get
			Set(ByVal value As Single)


				' Equal values return early so bound listeners are not notified of non-changes.
				If _Thickness = value Then
					Return
				End If

				_Thickness = value

				OnPropertyChanged(GetPropertyName(Function() Me.Thickness))
			End Set
		End Property


		Private _DashStyle As System.Drawing.Drawing2D.DashStyle
		Public Const PI_DASHSTYLE As String = "DashStyle"
		Public Property DashStyle() As System.Drawing.Drawing2D.DashStyle
			Get
				Return _DashStyle
			End Get
			Set(ByVal value As System.Drawing.Drawing2D.DashStyle)


				If _DashStyle = value Then
					Return
				End If

				_DashStyle = value

				OnPropertyChanged(GetPropertyName(Function() Me.DashStyle))
			End Set
		End Property

		Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

		Public Sub OnPropertyChanged(ByVal propertyName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End Sub

		Private Const CURRENT_VERSION As Integer = 1

		Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read

			Dim lvReader As New System.IO.BinaryReader(inputStream)

			Dim lvVersion As Integer = lvReader.ReadInt32
			' If lvVersion is below 1 and CheckVersion lets it through, the block below is skipped
			' and the fields keep their current values.
			VersionHelpers.CheckVersion(CURRENT_VERSION, lvVersion, Me.GetType.Name)

			With lvReader

				'first  property members

				If lvVersion >= 1 Then

					_Color = .ReadColor

					' DashStyle is stored as its Int32 value, matching the Write call below.
					_DashStyle = .ReadInt32

					_Thickness = .ReadSingle

				End If

			End With
		End Sub

		Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
			Dim lvwriter As New System.IO.BinaryWriter(outputStream)


			' The version comes first so Read can check it before reading any property.
			lvwriter.Write(CURRENT_VERSION)
			With lvwriter
				.Write(Color)
				.Write(DashStyle)
				.Write(Thickness)
			End With
		End Sub

		Public Function Clone() As LineStyle2
			Dim lvStream As New MemoryStream
			Write(lvStream, 1000)
			' Rewinding is required because the stream constructor reads from the current
			' position, which sits at the end after writing.
			lvStream.Seek(0, SeekOrigin.Begin)
			Return New LineStyle2(lvStream)
		End Function

		Public Function CloneBindableObject() As IBindableObject Implements IBindableObject.Clone
			Return Clone()
		End Function

		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			If Me Is obj Then Return True
			' Requires the exact runtime type, so a derived instance never equals a plain
			' LineStyle2.
			If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then Return False
			Dim lvItem As LineStyle2 = DirectCast(obj, LineStyle2)
			If ColorUtilities.Equals(Color, lvItem.Color) = False Then Return False
			If DashStyle <> lvItem.DashStyle Then Return False
			If Thickness <> lvItem.Thickness Then Return False
			Return True
		End Function

		Public Overrides Function GetHashCode() As Integer
			Return HashCodes.CreateHashCode()
		End Function

		Public Sub Load(ByVal item As IBindableObject) Implements IBindableObject.Load
			Dim source As LineStyle2 = TryCast(item, LineStyle2)
			If source Is Nothing Then Return
			Color = source.Color
			DashStyle = source.DashStyle
			Thickness = source.Thickness
		End Sub

		Public Overrides Function ToString() As String
			Return StringResources.str_Line_Style
		End Function


		Public ReadOnly Property isVisible() As Boolean
			Get
				' Needs both a positive width and a non-zero alpha; for example, Invisible() has
				' thickness 1 but a transparent color with alpha 0, so this returns False.
				Return (Thickness > 0 AndAlso Color.A > 0)
			End Get
		End Property

		Public Shared Function Invisible() As LineStyle2
			Return New LineStyle2(System.Drawing.Color.Transparent, 1, System.Drawing.Drawing2D.DashStyle.Solid)
		End Function

	End Class

End Namespace
