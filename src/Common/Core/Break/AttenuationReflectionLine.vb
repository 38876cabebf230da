Imports System.ComponentModel
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.NumericalMethods
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Core
Imports iRing.Aegis.Base
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Utilities
Imports ZaltaLor.Extensions

Namespace Common.Core.Break
	''' <summary>
	''' A class that holds the angular variations for the reflection from the small diameter to the large diameter in borehole.
	''' </summary>
	<LicenseProvider(GetType(ComponentLicenseProvider))>
	Partial Public Class AttenuationReflectionLine
		Implements INotifyPropertyChanged, IEquatable(Of AttenuationReflectionLine), IStreamable, ICloneable

#Region "Members"

		''' <summary>
		''' Read parses the layout only when the stored version is at least this value, so change it
		''' together with the Write and Read field order.
		''' </summary>
		Private Const CurrentStreamVersion As Integer = 1

		''' <summary>
		''' The name of the tag associated with this reflection line.
		''' </summary>
		Private _nameTag As String

		Property NameTag As String
			Get
				Return _nameTag
			End Get
			Set(value As String)
				' No PropertyChanged is raised for NameTag.
				If _nameTag = value Then Return
				_nameTag = value
			End Set
		End Property

		ReadOnly Property CSBToTSBRatio As Double
			Get
				Dim result As Double
				Dim dcsFromFreeFace As Double
				Dim dtsFromFreeFace As Double
				' Each distance is clamped to the range from SDBoreholeWall to FreeFace, so an
				' intersect of 0 counts as the full FreeFace. For example, with FreeFace 10, wall
				' 1, DCS 4 and DTS 7, the ratio is 6 / 3 = 2.
				dcsFromFreeFace = (DefaultCurve.FreeFace - DCSIntersect).Clamp(DefaultCurve.SDBoreholeWall, DefaultCurve.FreeFace)
				dtsFromFreeFace = (DefaultCurve.FreeFace - DTSIntersect).Clamp(DefaultCurve.SDBoreholeWall, DefaultCurve.FreeFace)
				result = dcsFromFreeFace / dtsFromFreeFace
				Return result
			End Get
		End Property

		''' <summary>
		''' The attenuation line describing the angular variations.
		''' </summary>
		Public Const PI_DEFAULT_CURVE As String = "DefaultCurve"
		Private WithEvents _DefaultCurve As AttenuationLine
		Public Property DefaultCurve As AttenuationLine
			Get
				Return _DefaultCurve
			End Get
			Set(value As AttenuationLine)
				' The value must not be Nothing, because Equals is called on it. Replacing the
				' curve rewires the WithEvents handler and rebuilds ReflectionCurve, which is
				' also rebuilt on later B, K or FreeFace changes.
				If value.Equals(_DefaultCurve) Then Return
				_DefaultCurve = value
				UpdateReflectionCurve()
				OnPropertyChanged(PI_DEFAULT_CURVE)
			End Set
		End Property

		''' <summary>
		''' The attenuation line describing the reflection from the DefaultCurve along the scale of StdDev.
		''' </summary>
		Public Const PI_REFLECTION_CUVE As String = "ReflectionCurve"
		Private _ReflectionCurve As AttenuationLine

		Public ReadOnly Property ReflectionCurve As AttenuationLine
			Get
				Return _ReflectionCurve
			End Get
		End Property

		''' <summary>
		''' Intersect of direct and small reflection curve beyond reflection point.
		''' </summary>
		Public Const PI_DCS_INTERSECT As String = "DCSIntersect"
		Private _DCSIntersect As Double
		Public Property DCSIntersect As Double
			Get
				Return _DCSIntersect
			End Get
			Set(value As Double)
				If DCSIntersect = value Then Return
				_DCSIntersect = value
				OnPropertyChanged(PI_DCS_INTERSECT)
			End Set
		End Property

		''' <summary>
		''' Intersect of small reflection and large reflection curve beyond reflection point.
		''' </summary>
		Public Const PI_SCS_INTERSECT As String = "SCSIntersect"
		Private _SCSIntersect As Double
		Public Property SCSIntersect As Double
			Get
				Return _SCSIntersect
			End Get
			Set(value As Double)
				If SCSIntersect = value Then Return
				_SCSIntersect = value
				OnPropertyChanged(PI_SCS_INTERSECT)
			End Set
		End Property

		''' <summary>
		''' Intersect of direct and large reflection curve beyond reflection point.
		''' </summary>
		Public Const PI_DTS_INTERSECT As String = "DTSIntersect"
		Private _DTSIntersect As Double
		Public Property DTSIntersect As Double
			Get
				Return _DTSIntersect
			End Get
			Set(value As Double)
				If DTSIntersect = value Then Return
				_DTSIntersect = value
				OnPropertyChanged(PI_DTS_INTERSECT)
			End Set
		End Property

		''' <summary>
		''' Intersect of small reflection and large reflection curve beyond reflection point.
		''' </summary>
		Public Const PI_STS_INTERSECT As String = "STSIntersect"
		Private _STSIntersect As Double
		Public Property STSIntersect As Double
			Get
				Return _STSIntersect
			End Get
			Set(value As Double)
				If STSIntersect = value Then Return
				_STSIntersect = value
				OnPropertyChanged(PI_STS_INTERSECT)
			End Set
		End Property

		''' <summary>
		''' Intersect of direct and small reflection curve  from free face.
		''' </summary>
		Public Const PI_DCS_IntersectFromFreeFace As String = "DCSIntersectFromFreeFace"
		Private _DCSIntersectFromFreeFace As Double
		Public Property DCSIntersectFromFreeface As Double
			Get
				Return _DCSIntersectFromFreeFace
			End Get
			Set(value As Double)
				' NaN never equals NaN, so assigning NaN again still raises PropertyChanged.
				If DCSIntersectFromFreeface = value Then Return
				_DCSIntersectFromFreeFace = value
				OnPropertyChanged(PI_DCS_IntersectFromFreeFace)
			End Set
		End Property

		''' <summary>
		''' Intersect of small reflection and large reflection curve  from free face.
		''' </summary>
		Public Const PI_SCS_IntersectFromFreeFace As String = "SCSIntersectFromFreeFace"
		Private _SCSIntersectFromFreeFace As Double
		Public Property SCSIntersectFromFreeFace As Double
			Get
				Return _SCSIntersectFromFreeFace
			End Get
			Set(value As Double)
				If SCSIntersectFromFreeFace = value Then Return
				_SCSIntersectFromFreeFace = value
				OnPropertyChanged(PI_SCS_IntersectFromFreeFace)
			End Set
		End Property

		''' <summary>
		''' Intersect of direct and large reflection curve  from free face.
		''' </summary>
		Public Const PI_DTS_IntersectFromFreeFace As String = "DTSIntersectFromFreeFace"
		Private _DTSIntersectFromFreeFace As Double
		Public Property DTSIntersectFromFreeFace As Double
			Get
				Return _DTSIntersectFromFreeFace
			End Get
			Set(value As Double)
				If DTSIntersectFromFreeFace = value Then Return
				_DTSIntersectFromFreeFace = value
				OnPropertyChanged(PI_DTS_IntersectFromFreeFace)
			End Set
		End Property

		''' <summary>
		''' Intersect of small reflection and large reflection curve  from free face.
		''' </summary>
		Public Const PI_STS_IntersectFromFreeFace As String = "STSIntersectFromFreeFace"
		Private _STSIntersectFromFreeFace As Double
		Public Property STSIntersectFromFreeFace As Double
			Get
				Return _STSIntersectFromFreeFace
			End Get
			Set(value As Double)
				If STSIntersectFromFreeFace = value Then Return
				_STSIntersectFromFreeFace = value
				OnPropertyChanged(PI_STS_IntersectFromFreeFace)
			End Set
		End Property

		''' <summary>
		''' The data points over which the reflection function was derived.
		''' </summary>
		Public Const PI_DATA_POINTS As String = "DataPoints"
		Private _DataPoints As List(Of Point3)
		Public Property DataPoints As List(Of Point3)
			Get
				Return _DataPoints
			End Get
			Set(value As List(Of Point3))
				' The check is by reference only. Changing the current list in place does not
				' refit the curve; assign a new list to trigger GenerateExpression.
				If _DataPoints Is value Then Return
				_DataPoints = value
				UpdateCurveFromDataPointsChange(PI_DATA_POINTS)
				OnPropertyChanged(PI_DATA_POINTS)
			End Set
		End Property

		''' <summary>
		''' The data points excluded from the reflection calculations.
		''' </summary>
		Public Const PI_EXCLUDED_DATA_POINTS As String = "ExcludedDataPoints"
		Private _ExcludedDataPoints As List(Of Point3)
		Public Property ExcludedDataPoints As List(Of Point3)
			Get
				Return _ExcludedDataPoints
			End Get
			Set(value As List(Of Point3))
				If _ExcludedDataPoints Is value Then Return
				_ExcludedDataPoints = value
				' Only PI_DATA_POINTS triggers a refit, so changing the excluded points leaves the
				' curve as it is. The fit always uses every point in DataPoints.
				UpdateCurveFromDataPointsChange(PI_EXCLUDED_DATA_POINTS)
				OnPropertyChanged(PI_EXCLUDED_DATA_POINTS)
			End Set
		End Property

		''' <summary>
		''' The weight of the reflection point along the std dev scale.
		''' </summary>
		Public Property SDReflectionPointWeight As Double

		''' <summary>
		''' The energy at which the reflection occurs.
		''' </summary>
		Public Property SDReflectionPointEnergy As Double

		Public Sub New()
			_nameTag = String.Empty
			_DefaultCurve = New AttenuationLine()
			_ReflectionCurve = New AttenuationLine()
			_DataPoints = New List(Of Point3)
			_ExcludedDataPoints = New List(Of Point3)
		End Sub

		Public Sub New(inputStream As Stream)
			Me.New()
			Read(inputStream)
		End Sub

		Shared Sub New()
			' Validation runs once, before the first use of the type. A failed license check makes
			' the type unusable for the rest of the AppDomain.
			LicenseManager.Validate(GetType(AttenuationReflectionLine))
		End Sub

		Private Sub UpdateCurveFromDataPointsChange(ByVal propertyIdentifier As String)
			Select Case propertyIdentifier

				Case PI_DATA_POINTS
					' A missing or empty list leaves the current curve coefficients unchanged.
					If DataPoints Is Nothing OrElse DataPoints.Count = 0 Then Return
					GenerateExpression()
			End Select
		End Sub

		Public Sub GenerateExpression()
			Try
				If _DataPoints Is Nothing Then Return
				Dim fittableCoordinates As New List(Of Point2)
				For Each pt As Point3 In _DataPoints
					' Taking log10 of both coordinates turns a power law into a straight line. A
					' zero X or Y gives negative infinity and a negative one gives NaN, which then
					' goes into the fit.
					fittableCoordinates.Add(New Point2(System.Math.Log10(pt.X), System.Math.Log10(pt.Y)))
				Next
				Dim initialCoeffs() As Double = New Double() {1, 1}
				Dim solver As New BestFit(AddressOf FittableFunctions.LinearFunc, AddressOf FittableFunctions.LinearPartialDerivativeFunc, fittableCoordinates.ToArray, initialCoeffs)
				Dim values As List(Of Double) = solver.Fit()


				' The first fitted coefficient is negated into BValue and the second becomes the
				' power of ten for KValue. For example, coefficients {-1.6, 3} give BValue 1.6 and
				' KValue 1000.
				DefaultCurve.BValue = -values(0)
				DefaultCurve.KValue = System.Math.Pow(10, values(1))
				Dim residual As Double = solver.ComputeMeanPercentError()
			Catch ex As Exception
				Throw New Exception("support@vendor.example")
			End Try
		End Sub


		Sub SetIntersect(ByVal strength As Double, ByVal intersect As String)
			' An unknown intersect name changes nothing.
			Select Case intersect
				Case AttenuationReflectionLine.PI_SCS_INTERSECT
					If DefaultCurve.KValue <= 0 OrElse DefaultCurve.BValue <= 0 OrElse strength = 0 Then
						SCSIntersect = 0
					' Without a usable free face or reflection curve, only the direct curve is
					' used. Otherwise the smaller of the two SD values at this strength is taken.
					ElseIf DefaultCurve.FreeFace <= 0 OrElse _
						ReflectionCurve.KValue <= 0 Then
						SCSIntersect = DefaultCurve.getSDAt(strength)
					Else
						SCSIntersect = System.Math.Min(DefaultCurve.getSDAt(strength), ReflectionCurve.getSDAt(strength))
					End If
					' Any value outside the range from the borehole wall to the free face is
					' stored as 0. A 0 then becomes a NaN distance from the free face.
					If SCSIntersect < DefaultCurve.SDBoreholeWall OrElse SCSIntersect > DefaultCurve.FreeFace Then
						SCSIntersect = 0
					End If
					' When FreeFace is not positive, the distance from the free face keeps its
					' previous value.
					If DefaultCurve IsNot Nothing AndAlso DefaultCurve.FreeFace > 0 Then
						If SCSIntersect = 0 Then
							SCSIntersectFromFreeFace = Double.NaN
						Else
							SCSIntersectFromFreeFace = DefaultCurve.FreeFace - SCSIntersect
						End If
					End If

				Case AttenuationReflectionLine.PI_DCS_INTERSECT
					If DefaultCurve.KValue <= 0 OrElse DefaultCurve.BValue <= 0 OrElse strength = 0 Then
						DCSIntersect = 0
					ElseIf DefaultCurve.FreeFace <= 0 OrElse _
						ReflectionCurve.KValue <= 0 Then
						DCSIntersect = DefaultCurve.getSDAt(strength)
					Else
						DCSIntersect = System.Math.Min(DefaultCurve.getSDAt(strength), ReflectionCurve.getSDAt(strength))
					End If
					If DCSIntersect < DefaultCurve.SDBoreholeWall OrElse DCSIntersect > DefaultCurve.FreeFace Then
						DCSIntersect = 0
					End If
					If DefaultCurve IsNot Nothing AndAlso DefaultCurve.FreeFace > 0 Then
						If DCSIntersect = 0 Then
							DCSIntersectFromFreeface = Double.NaN
						Else
							DCSIntersectFromFreeface = DefaultCurve.FreeFace - DCSIntersect
						End If
					End If

				Case AttenuationReflectionLine.PI_STS_INTERSECT
					If DefaultCurve.KValue <= 0 OrElse DefaultCurve.BValue <= 0 OrElse strength = 0 Then
						STSIntersect = 0
					ElseIf DefaultCurve.FreeFace <= 0 OrElse _
						ReflectionCurve.KValue <= 0 Then
						STSIntersect = DefaultCurve.getSDAt(strength)
					Else
						STSIntersect = System.Math.Min(DefaultCurve.getSDAt(strength), ReflectionCurve.getSDAt(strength))
					End If

					If STSIntersect < DefaultCurve.SDBoreholeWall OrElse STSIntersect > DefaultCurve.FreeFace Then
						STSIntersect = 0
					End If

					If DefaultCurve IsNot Nothing AndAlso DefaultCurve.FreeFace > 0 Then
						If STSIntersect = 0 Then
							STSIntersectFromFreeFace = Double.NaN
						Else
							STSIntersectFromFreeFace = DefaultCurve.FreeFace - STSIntersect
						End If
					End If

				Case AttenuationReflectionLine.PI_DTS_INTERSECT
					If DefaultCurve.KValue <= 0 OrElse DefaultCurve.BValue <= 0 OrElse strength = 0 Then
						DTSIntersect = 0
					ElseIf DefaultCurve.FreeFace <= 0 OrElse _
						ReflectionCurve.KValue <= 0 Then
						DTSIntersect = DefaultCurve.getSDAt(strength)
					Else
						DTSIntersect = System.Math.Min(DefaultCurve.getSDAt(strength), ReflectionCurve.getSDAt(strength))
					End If
					If DTSIntersect < DefaultCurve.SDBoreholeWall OrElse DTSIntersect > DefaultCurve.FreeFace Then
						DTSIntersect = 0
					End If
					If DefaultCurve IsNot Nothing AndAlso DefaultCurve.FreeFace > 0 Then
						If DTSIntersect = 0 Then
							DTSIntersectFromFreeFace = Double.NaN
						Else
							DTSIntersectFromFreeFace = DefaultCurve.FreeFace - DTSIntersect
						End If
					End If
			End Select

		End Sub


#End Region

#Region "Methods"


		''' <summary>
		''' Handles the PropertyChanged events of the DefaultCurve.
		''' </summary>
		''' <param name="sender">The source of the event.</param>
		''' <param name="e">The <see cref="PropertyChangedEventArgs" /> instance containing the event data.</param>
		''' <remarks>
		''' This method updates the Reflect curve when a property change notification is issued from the DefaultCurve.
		''' </remarks>
		Private Sub DefaultCurve_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _DefaultCurve.PropertyChanged
			Select Case e.PropertyName
				Case AttenuationLine.PI_B_VALUE
					UpdateReflectionCurve()
					' The curve's own property names are re-raised from this object, so listeners
					' see them after ReflectionCurve is refreshed.
					OnPropertyChanged(AttenuationLine.PI_B_VALUE)
				Case AttenuationLine.PI_K_VALUE
					UpdateReflectionCurve()
					OnPropertyChanged(AttenuationLine.PI_K_VALUE)
				Case AttenuationLine.PI_FREE_FACE
					UpdateReflectionCurve()
					OnPropertyChanged(AttenuationLine.PI_FREE_FACE)
					' Only positive intersects are re-measured. Intersects at 0 keep their NaN
					' distance.
					If SCSIntersect > 0 Then SCSIntersectFromFreeFace = DefaultCurve.FreeFace - SCSIntersect
					If STSIntersect > 0 Then STSIntersectFromFreeFace = DefaultCurve.FreeFace - STSIntersect
					If DCSIntersect > 0 Then DCSIntersectFromFreeface = DefaultCurve.FreeFace - DCSIntersect
					If DTSIntersect > 0 Then DTSIntersectFromFreeFace = DefaultCurve.FreeFace - DTSIntersect
				Case AttenuationLine.PI_SD_BOREHOLE_WALL
					OnPropertyChanged(AttenuationLine.PI_SD_BOREHOLE_WALL)
			End Select
		End Sub

		''' <summary>
		''' Calculates the ReflectionCurve.
		''' </summary>
		Private Sub UpdateReflectionCurve()
			Dim freshARL As AttenuationLine = DefaultCurve.Reflect()
			If freshARL IsNot Nothing Then
				' A Nothing result from Reflect is replaced by an empty line so that SetIntersect
				' can always read ReflectionCurve.KValue.
				_ReflectionCurve = freshARL
			Else
				_ReflectionCurve = New AttenuationLine()
			End If
			OnPropertyChanged(PI_REFLECTION_CUVE)
		End Sub


		''' <summary>
		''' Writes data in streamable fashion to the specified stream.
		''' </summary>
		''' <param name="outputStream">The stream to which to write to.</param>
		Public Sub Write(ByVal outputStream As Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
			Dim writer As New BinaryWriter(outputStream)
			'Version
			writer.Write(CurrentStreamVersion)
			'DefaultCurve
			DefaultCurve.Write(outputStream, saveAsReleaseVersion)
			' The field order here must match Read exactly. The FromFreeFace distances,
			' ExcludedDataPoints, SDReflectionPointWeight and SDReflectionPointEnergy are not
			' written, so Read and Clone drop them. NameTag must not be Nothing, because
			' BinaryWriter rejects a null string.
			writer.Write(NameTag)
			writer.Write(DCSIntersect)
			writer.Write(SCSIntersect)
			writer.Write(DTSIntersect)
			writer.Write(STSIntersect)
			If DataPoints Is Nothing Then
				writer.Write(0)
			Else
				writer.Write(DataPoints.Count)
				Dim final As Integer = DataPoints.Count - 1
				Dim cont As Integer = 0
				While cont <= final
					writer.Write(DataPoints(cont).X)
					writer.Write(DataPoints(cont).Y)
					writer.Write(DataPoints(cont).Z)
					cont += 1
				End While
			End If
			writer.Flush()
			' The writer is dropped instead of disposed, because disposing a BinaryWriter would
			' close the caller's stream.
			writer = Nothing
		End Sub

		''' <summary>
		''' Reads data in streamable fashion from the specified stream.
		''' </summary>
		''' <param name="inputStream">The stream with the data required to populate the implementer.</param>
		Public Sub Read(ByVal inputStream As Stream) Implements IStreamable.Read
			Dim reader As New BinaryReader(inputStream)
			'Version
			Dim version As Integer = reader.ReadInt32()
			VersionHelpers.CheckVersion(CurrentStreamVersion, version, Me.GetType().Name)
			' When the stored version is below the current one, nothing past the version integer
			' is read.
			If version >= CurrentStreamVersion Then
				'DefaultCurve
				DefaultCurve = New AttenuationLine(inputStream)
				' ReflectionCurve is rebuilt from the loaded curve, not read from the stream.
				_ReflectionCurve = If(DefaultCurve.Reflect(), New AttenuationLine())
				NameTag = reader.ReadString()
				' Intersects are restored through their fields, so no change events fire and the
				' FromFreeFace distances are not recomputed.
				_DCSIntersect = reader.ReadDouble()
				_SCSIntersect = reader.ReadDouble()
				_DTSIntersect = reader.ReadDouble()
				_STSIntersect = reader.ReadDouble()
				Dim count As Integer = reader.ReadInt32()
				Dim final As Integer = count - 1
				For cont As Integer = 0 To final
					' Points are appended with Add rather than through the DataPoints setter, so
					' no refit happens on load. DataPoints must already be a list here, and any
					' points already in it are kept ahead of the loaded ones.
					Me.DataPoints.Add(New Point3(reader.ReadDouble(), reader.ReadDouble(), reader.ReadDouble()))
				Next
			End If
			reader = Nothing
		End Sub

		''' <summary>
		''' Determines whether the specified AttenuationReflectionLine is equal to this instance.
		''' </summary>
		''' <param name="other">An AttenuationReflectionLine to compare to this instance.</param>
		''' <returns><c>true</c> if the specified <see cref="AttenuationReflectionLine"></see> is equal to this instance; otherwise, <c>false</c>.</returns>
		''' <seealso cref="Object.Equals(Object)"></seealso>
		Public Overloads Function Equals(ByVal other As AttenuationReflectionLine) _
		 As Boolean Implements IEquatable(Of AttenuationReflectionLine).Equals
			If other Is Nothing Then Return False

			Dim sameRef As Boolean = (Me Is other)
			If sameRef Then Return True

			' NameTag, data points and the FromFreeFace distances are not compared.
			If DefaultCurve.Equals(other.DefaultCurve) AndAlso
			 DCSIntersect = other.DCSIntersect AndAlso
			  SCSIntersect = other.SCSIntersect AndAlso
			   DTSIntersect = other.DTSIntersect AndAlso
				STSIntersect = other.STSIntersect Then
				Return True
			End If

			Return False
		End Function

#Region "ICloneable"

		Public Function CloneImplementation() As Object Implements ICloneable.Clone
			Return Clone()
		End Function

		''' <summary>
		''' Creates a clone of this instance without copying default values.
		''' </summary>
		''' <returns>A clone without default properties set.</returns>
		Public Function Clone() As AttenuationReflectionLine
			Dim newStream As MemoryStream
			Dim newARL As AttenuationReflectionLine

			newStream = New MemoryStream()
			' Cloning round-trips through the binary format, so the copy carries only the fields
			' that Write stores.
			Write(newStream, CType(1000, iRing.Aegis.Base.Version))
			newStream.Seek(0, SeekOrigin.Begin)

			newARL = New AttenuationReflectionLine(newStream)
			Return newARL
		End Function

#End Region

#Region "INotifyPropertyChanged"

		''' <summary>
		''' Occurs when a property value changes.
		''' </summary>
		''' <seealso cref="INotifyPropertyChanged.PropertyChanged"></seealso>
		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		''' <summary>
		''' Raises the <see cref="E:PropertyChanged"></see> event.
		''' </summary>
		''' <param name="propertyName">Name of the property.</param>
		Protected Sub OnPropertyChanged(ByVal propertyName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End Sub

#End Region

#End Region

	End Class

End Namespace
