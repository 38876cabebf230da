' Models an outline of a given width and height, centred on the origin, whose top is rounded
' either by one arc (when Radius2 is NaN) or by a left corner arc of Radius1 and a right corner
' arc of Radius2. The property setters clamp each new value against the others so the arcs fit the
' width, and raise PropertyChanged with the PI_ name constants. Circle1 and Circle2 are rebuilt
' from the current values on each read, and ToPolyline traces the outline from them. Read and
' Write keep the four values in one fixed order, and Clone uses that order to copy a shape through
' a memory stream.
Imports ZaltaLor.Common
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Serialization

Namespace Drifting
Partial Public Class DriftShape
	Implements IStreamable
	Implements System.ComponentModel.INotifyPropertyChanged
	Implements ICloneable

#Region " INotifyPropertyChanged "

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	''' <summary>
	''' The setters pass their PI_ constants as the property name.
	''' </summary>
	Private Sub FirePropertyChanged(ByVal propertyName As String)
		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
	End Sub

#End Region

#Region " Properties "

	Private _Width As Double
	Public Const PI_WIDTH As String = "Width"
	Public Property Width As Double
		Get
			Return _Width
		End Get
		Set(value As Double)
			' Changes smaller than 0.0001 and values of zero or less are dropped without raising
			' an event.
			If System.Math.Abs(value - _Width) < 0.0001 Then Return
			If value <= 0 Then Return
			If Double.IsNaN(_Radius2) Then
				' With one arc the width may not exceed the arc's diameter, so the arc still meets
				' both sides: Radius1 3 and value 8 give Width 6.
				_Width = If(Me.Radius1 * 2 < value, Me.Radius1 * 2, value)
			Else
				' With two arcs the width is raised to at least Radius1 + Radius2 so the corners
				' don't overlap: radii 2 and 3 with value 4 give Width 5.
				_Width = If(Me.Radius1 + Me.Radius2 > value, Me.Radius1 + Me.Radius2, value)
			End If
			FirePropertyChanged(PI_WIDTH)
		End Set
	End Property

	Private _Height As Double
	Public Const PI_HEIGHT As String = "Height"
	Public Property Height As Double
		Get
			Return _Height
		End Get
		Set(value As Double)
			If System.Math.Abs(value - _Height) < 0.0001 Then Return
			If Double.IsNaN(_Radius2) Then
				' Values below the radius, or below the larger radius in two-arc mode, are raised
				' to it.
				_Height = If(value < Me.Radius1, Me.Radius1, value)
			Else
				_Height = If(value < System.Math.Max(Me.Radius1, Me.Radius2), System.Math.Max(Me.Radius1, Me.Radius2), value)
			End If
			FirePropertyChanged(PI_HEIGHT)
		End Set
	End Property

	Private _Circle1 As Circle
	Private _Circle2 As Circle

	''' <summary>
	''' Each center sits one radius below y = Height / 2, so the arc's top touches the top edge;
	''' with two arcs each circle also touches its side edge.
	''' </summary>
	Public ReadOnly Property Circle1 As Circle
		Get
			Dim result As Circle
			If Double.IsNaN(_Radius2) Then
				result = New Circle(New Point2(0, Me.Height / 2 - Me.Radius1), Me.Radius1)
			Else
				result = New Circle(New Point2(-Me.Width / 2 + Me.Radius1, Me.Height / 2 - Me.Radius1), Me.Radius1)
			End If
			Return result
		End Get
	End Property

	Public ReadOnly Property Circle2 As Circle
		Get
			' Returns Nothing in single-arc mode.
			Return If(Double.IsNaN(_Radius2), Nothing, New Circle(New Point2(Me.Width / 2 - Me.Radius2, Me.Height / 2 - Me.Radius2), Me.Radius2))
		End Get
	End Property

	Private _Radius1 As Double
	Public Const PI_RADIUS_1 As String = "Radius1"
	Public Property Radius1 As Double
		Get
			Return _Radius1
		End Get
		Set(value As Double)
			If System.Math.Abs(value - _Radius1) < 0.001 Then Return
			_Radius1 = value
			If Double.IsNaN(Me.Radius2) Then
				' Single-arc mode keeps the diameter at least Width: with Width 10, a value of 3
				' becomes 5.
				If _Radius1 * 2 < Me.Width Then
					_Radius1 = Me.Width / 2
				End If
				_Circle1 = New Circle(New Point2(0, Me.Height / 2 - _Radius1), _Radius1)
				_Circle2 = Nothing
			Else
				' Radius1 is capped at Width and Radius2 is then shrunk so both fit side by side;
				' that change to Radius2 raises no event of its own.
				If _Radius1 > Me.Width Then
					_Radius1 = Me.Width
				End If
				If _Radius1 + _Radius2 > Me.Width Then
					_Radius2 = Me.Width - _Radius1
				End If
				_Circle1 = New Circle(New Point2(-Me.Width / 2 + Me.Radius1, Me.Height / 2 - _Radius1), _Radius1)
				_Circle2 = New Circle(New Point2(Me.Width / 2 - Me.Radius2, Me.Height / 2 - _Radius2), _Radius2)
			End If
			FirePropertyChanged(PI_RADIUS_1)
		End Set
	End Property

	Private _Radius2 As Double
	Public Const PI_RADIUS_2 As String = "Radius2"
	Public Property Radius2 As Double
		Get
			Return _Radius2
		End Get
		Set(value As Double)
			' A NaN on either side makes this comparison false, so switching to or from single-arc
			' mode always goes ahead.
			If System.Math.Abs(value - _Radius2) < 0.001 Then Return
			_Radius2 = value
			' Assigning NaN switches to single-arc mode, enlarging Radius1 to Width / 2 if needed.
			If Double.IsNaN(_Radius2) Then
				If _Radius1 * 2 < Me.Width Then _Radius1 = Me.Width / 2
				_Circle1 = New Circle(New Point2(0, Me.Height / 2 - _Radius1), _Radius1)
				_Circle2 = Nothing
				FirePropertyChanged(PI_RADIUS_2)
				Exit Property
			End If
			If _Radius2 > Me.Width Then
				_Radius2 = Me.Width
			End If
			' Here Radius1 gives way instead: Width 10, Radius1 4 and a new Radius2 of 8 leave
			' Radius1 at 2.
			If _Radius1 + _Radius2 > Me.Width Then
				_Radius1 = Me.Width - _Radius2
			End If
			_Circle1 = New Circle(New Point2(-Me.Width / 2 + Me.Radius1, Me.Height / 2 - _Radius1), _Radius1)
			_Circle2 = New Circle(New Point2(Me.Width / 2 - Me.Radius2, Me.Height / 2 - _Radius2), _Radius2)
			FirePropertyChanged(PI_RADIUS_2)
		End Set
	End Property

	Private _Version As Integer = 1

#End Region

#Region " Methods "

	''' <summary>
	''' The outline starts at the bottom-right corner, runs to the bottom-left corner, goes over the
	''' top and returns to its start.
	''' </summary>
	Public Function ToPolyline() As PolylineF
		Dim resultPoints As New List(Of PointF)
		resultPoints.Add(New PointF(CSng(Me.Width / 2), CSng(-Me.Height / 2)))
		resultPoints.Add(New PointF(CSng(-Me.Width / 2), CSng(-Me.Height / 2)))
		If Double.IsNaN(Me.Radius2) Then
			Dim line1 As New Line2(New Point2(-Me.Width / 2, -Me.Height / 2), New Point2(-Me.Width / 2, Me.Height / 2))
			Dim line2 As New Line2(New Point2(Me.Width / 2, -Me.Height / 2), New Point2(Me.Width / 2, Me.Height / 2))
			Dim path1IntersectionPoints As List(Of Double) = Intersections.CircleLineSegmentIntersection_Components(Me.Circle1, line1)
			Dim path2IntersectionPoints As List(Of Double) = Intersections.CircleLineSegmentIntersection_Components(Me.Circle1, line2)
			' Returns Nothing when the circle misses either side segment.
			If path1IntersectionPoints Is Nothing OrElse path1IntersectionPoints.Count = 0 Then Return Nothing
			If path2IntersectionPoints Is Nothing OrElse path2IntersectionPoints.Count = 0 Then Return Nothing

			' The largest returned value on each side gives the intersection point used as that
			' end of the arc.
			Dim driftShapeIntersectionPath1 As Point2 = line1.PointAt(path1IntersectionPoints.Max())
			Dim driftShapeIntersectionPath2 As Point2 = line2.PointAt(path2IntersectionPoints.Max())
			Dim startAngle As Double = (driftShapeIntersectionPath2 - Me.Circle1.CenterPoint).Angle()
			Dim endAngle As Double = (driftShapeIntersectionPath1 - Me.Circle1.CenterPoint).Angle()

			resultPoints.Add(CType(driftShapeIntersectionPath1, PointF))
			' The arc runs from the left point's angle to the right point's angle in 30 steps,
			' between the two side points.
			resultPoints.AddRange(Me.Circle1.getPoints(endAngle, startAngle, 30))
			resultPoints.Add(CType(driftShapeIntersectionPath2, PointF))
		Else
			resultPoints.Add(New PointF(CSng(-Me.Width / 2), CSng(Me.Height / 2 - Me.Radius1)))
			' Two-arc outline: up the left edge, a quarter arc from pi to pi/2 on Circle1,
			' straight across the top, a quarter arc from pi/2 to 0 on Circle2, then down the
			' right edge.
			resultPoints.AddRange(Me.Circle1.getPoints(3.14159265359, 1.570796326795, 15))
			resultPoints.Add(New PointF(CSng(-Me.Width / 2 + Me.Radius1), CSng(Me.Height / 2)))
			resultPoints.Add(New PointF(CSng(Me.Width / 2 - Me.Radius2), CSng(Me.Height / 2)))
			resultPoints.AddRange(Me.Circle2.getPoints(1.570796326795, 0, 15))
			resultPoints.Add(New PointF(CSng(Me.Width / 2), CSng(Me.Height / 2 - Me.Radius2)))
		End If
		' Repeating the first point closes the polyline.
		resultPoints.Add(New PointF(CSng(Me.Width / 2), CSng(-Me.Height / 2)))
		Dim result As New PolylineF(resultPoints, Me)
		Return result
	End Function

	Public Function Circles() As List(Of Circle)
		' In single-arc mode the second entry is Nothing.
		Dim list As New List(Of Circle)({Me.Circle1, Me.Circle2})
		Return list
	End Function

#End Region

#Region " Serialization "

	Public Sub Read(inputStream As System.IO.Stream) Implements IStreamable.Read
		Dim reader As New ExtendedBinaryReader(inputStream)
		Dim fileVersion As Integer = reader.ReadInt32
		ExtendedBinaryReader.CheckVersion(Me._Version, fileVersion, Me.GetType.Name)
		If fileVersion < 1 Then Return

		' Fields are assigned directly, so the setters' clamping and PropertyChanged are skipped;
		' values come in the order Write stores them.
		Me._Width = reader.ReadDouble
		Me._Height = reader.ReadDouble
		Me._Radius1 = reader.ReadDouble
		Me._Radius2 = reader.ReadDouble
	End Sub

	Public Sub Write(outputStream As System.IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
		Dim writer As New ExtendedBinaryWriter(outputStream)

		' Format: an Int32 version, then Width, Height, Radius1 and Radius2 as doubles.
		writer.Write(Me._Version)
		writer.Write(Me._Width)
		writer.Write(Me._Height)
		writer.Write(Me._Radius1)
		writer.Write(Me._Radius2)
		writer.Flush()
	End Sub

#End Region

#Region " Equality Type Members "

	Public Overrides Function Equals(obj As Object) As Boolean
		If Me Is obj Then
			Return True
		End If
		' Only objects of exactly the same runtime type can compare equal.
		If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then
			Return False
		End If
		Dim thatDriftShape As DriftShape = DirectCast(obj, DriftShape)
		' Each of the four fields is compared with a tolerance of 0.0001.
		If Not DoubleHelper.DoubleEquals(thatDriftShape._Width, Me._Width, 0.0001) Then
			Return False
		End If
		Dim heightNotEquals As Boolean = Not DoubleHelper.DoubleEquals(thatDriftShape._Height, Me._Height, 0.0001)
		If heightNotEquals Then
			Return False
		End If
		Dim radius1NotEquals As Boolean = Not DoubleHelper.DoubleEquals(thatDriftShape._Radius1, Me._Radius1, 0.0001)
		If radius1NotEquals Then
			Return False
		End If
		If Not DoubleHelper.DoubleEquals(thatDriftShape._Radius2, Me._Radius2, 0.0001) Then
			Return False
		End If
		Return True
	End Function

	Public Overrides Function GetHashCode() As Integer
		Return HashCodeHelper.CreateHashCode()
	End Function

#End Region

#Region " ICloneable Implementation "

	Public Function Clone() As DriftShape
		Dim s As New System.IO.MemoryStream
		Write(s, iRing.Aegis.Base.Version.Current)
		' Write leaves the stream at its end, so it is rewound before the stream constructor reads
		' it back.
		s.Seek(0, System.IO.SeekOrigin.Begin)
		Return New DriftShape(s)
	End Function

	Public Function CloneImplementation() As Object Implements ICloneable.Clone
		Return Clone()
	End Function

#End Region

	''' <summary>
	''' All four values stay zero, so Radius2 is not NaN and a new shape starts in two-arc mode.
	''' </summary>
	Public Sub New()
	End Sub

	Public Sub New(inputStream As IO.Stream)
		Read(inputStream)
	End Sub

End Class
End Namespace
