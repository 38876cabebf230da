Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Core.Interfaces
Imports System.IO
Imports System.Drawing
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports ZaltaLor.Common.Interfaces
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Extensions

Namespace Common.Core

	''' <summary>
	''' Core detonator object that is used throughout the program
	''' </summary>
	Partial Public Class Detonator
		Implements INotifyPropertyChanged
		Implements IDirty
		Implements ICloneable
		Implements IEquatable(Of Detonator)
		Implements IStreamable
		Implements ICoreEntity
		Implements IUnique
		Implements IModifyUnique
		Implements IDentifiable
		Implements IComparable

		Private _GUID As String
		Private _DetonatorID As Int32
		Public Const PI_DETONATORID As String = "DetonatorID"
		''' <summary>
		'''  Gets or sets detonator id
		''' </summary>
		Public Property DetonatorID As Int32
			Get
				Return _DetonatorID
			End Get
			Set(ByVal value As Int32)
				If _DetonatorID = value Then Return
				_DetonatorID = value
				OnPropertyChanged(PI_DETONATORID)
			End Set
		End Property

		Private _Name As String
		Public Const PI_NAME As String = "Name"
		''' <summary>
		''' Gets or sets detonator name
		''' </summary>
		Public Property ID As String Implements IDentifiable.ID
			Get
				Return _Name
			End Get
			Set(ByVal value As String)
				' The setters compare with case, so a change of case alone raises a notification
				' even though Equals treats the two values as equal.
				If Not (String.Compare(_Name, value) = 0) Then
					_Name = value
					OnPropertyChanged(PI_NAME)
				End If
			End Set
		End Property

		''' <summary>
		''' Gets the unique id of the detonator
		''' </summary>
		Public ReadOnly Property UniqueID As Integer Implements IUnique.UniqueID
			Get
				Return DetonatorID
			End Get
		End Property

		''' <summary>
		''' Sets the unique id of the detonator
		''' </summary>
		Public Sub SetUniqueID(ByVal value As Integer) Implements IModifyUnique.SetUniqueID
			DetonatorID = value
		End Sub

		''' <summary>
		''' Gets the GUID of the detonator
		''' </summary>
		Public ReadOnly Property GUID As String Implements IUnique.GUID
			Get
				Return _GUID
			End Get
		End Property

		Private _Manufacturername As String
		Public Const PI_MANUFACTURER_NAME As String = "ManufacturerName"
		''' <summary>
		''' Gets or sets manufacturer name
		''' </summary>
		Public Property ManufacturerName As String
			Get
				Return _Manufacturername
			End Get
			Set(ByVal value As String)
				If Not (String.Compare(_Manufacturername, value) = 0) Then
					_Manufacturername = value
					OnPropertyChanged(PI_MANUFACTURER_NAME)
				End If
			End Set
		End Property

		Private _MiningMethod As String
		Public Const PI_MININGMETHOD As String = "MiningMethod"
		''' <summary>
		''' Gets or sets mining method
		''' </summary>
		Public Property MiningMethod As String
			Get
				Return _MiningMethod
			End Get
			Set(ByVal value As String)
				If Not (String.Compare(_MiningMethod, value) = 0) Then
					_MiningMethod = value
					OnPropertyChanged(PI_MININGMETHOD)
				End If
			End Set
		End Property

		Private _DataSource As String
		Public Const PI_DATASOURCE As String = "DataSource"
		''' <summary>
		''' Gets or sets data source
		''' </summary>
		Public Property DataSource As String
			Get
				Return _DataSource
			End Get
			Set(ByVal value As String)
				If String.Compare(_DataSource, value) = 0 Then Return
				_DataSource = value
				OnPropertyChanged(PI_DATASOURCE)
			End Set
		End Property

		Private _Comments As String
		Public Const PI_COMMENTS As String = "Comments"
		''' <summary>
		''' Gets or sets detonator comments
		''' </summary>
		Public Property Comments As String
			Get
				Return _Comments
			End Get
			Set(ByVal value As String)
				If Not (String.Compare(_Comments, value) = 0) Then
					_Comments = value
					OnPropertyChanged(PI_COMMENTS)
				End If
			End Set
		End Property

		Private _IsPyrotechnic As Boolean
		Public Const PI_ISPYROTECHNIC As String = "IsPyrotechnic"
		''' <summary>
		''' Gets or sets whether the detonator is pyrotechnic
		''' </summary>
		Public Property IsPyrotechnic As Boolean
			Get
				Return _IsPyrotechnic
			End Get
			Set(ByVal value As Boolean)
				If _IsPyrotechnic = value Then Return
				_IsPyrotechnic = value
				OnPropertyChanged(PI_ISPYROTECHNIC)
			End Set
		End Property

		Private _PyrotechnicDelays As List(Of DetonatorDelay)
		Public Const PI_PYROTECHNICDELAYS As String = "PyrotechnicDelays"
		Public Property PyrotechnicDelays As List(Of DetonatorDelay)
			Get
				Return _PyrotechnicDelays
			End Get
			Set(ByVal value As List(Of DetonatorDelay))
				' Only replacing the list raises a notification; adding or removing items in place
				' does not.
				If _PyrotechnicDelays Is value Then Return
				_PyrotechnicDelays = value
				OnPropertyChanged(PI_PYROTECHNICDELAYS)
			End Set
		End Property

		Private _DelayScatter As Double
		Public Const PI_DELAYSCATTER As String = "DelayScatter"
		''' <summary>
		'''  Gets or sets the delay scatter
		''' </summary>
		Public Property DelayScatter As Double
			Get
				Return _DelayScatter
			End Get
			Set(ByVal value As Double)
				If _DelayScatter = value Then Return
				_DelayScatter = value
				OnPropertyChanged(PI_DELAYSCATTER)
			End Set
		End Property

		Private _ElectronicMaxDelay As Double
		Public Const PI_ELECTRONICMAXDELAY As String = "ElectronicMaxDelay"
		''' <summary>
		''' Gets or sets the maximum electronic delay
		''' </summary>
		Public Property ElectronicMaxDelay As Double
			Get
				Return _ElectronicMaxDelay
			End Get
			Set(ByVal value As Double)
				If _ElectronicMaxDelay = value Then Return
				_ElectronicMaxDelay = value
				OnPropertyChanged(PI_ELECTRONICMAXDELAY)
			End Set
		End Property

		Private _slack_length As Double
		Public Const PI_SLACK_LENGTH As String = "SlackLength"

		Public Property SlackLength As Double
			Get
				Return _slack_length
			End Get
			Set(ByVal value As Double)
				' Changes smaller than 0.000001 are ignored and raise no notification.
				If DoubleHelper.DoubleEquals(value, _slack_length, 0.000001) Then Return
				_slack_length = value
				OnPropertyChanged(PI_SLACK_LENGTH)
			End Set
		End Property

		Private _LegLengths As List(Of DetonatorLegLength)
		Public Const PI_LEGLENGTHS As String = "LegLengths"
		''' <summary>
		''' Gets or sets the available leg lengths
		''' </summary>
		Public Property LegLengths As List(Of DetonatorLegLength)
			Get
				Return _LegLengths
			End Get
			Set(ByVal value As List(Of DetonatorLegLength))
				If _LegLengths Is value Then Return
				_LegLengths = value
				OnPropertyChanged(PI_LEGLENGTHS)
			End Set
		End Property

		Private _color As String
		Public Const PI_PHYSICAL_DETONATOR_COLOR_DESCRIPTION As String = "PhysicalDetonatorColorDescription"
		''' <summary>
		''' Physical detonator color
		''' </summary>
		Public Property PhysicalDetonatorColorDescription As String
			Get
				Return _color
			End Get
			Set(ByVal value As String)
				If Not (String.Compare(_color, value) = 0) Then
					_color = value
					OnPropertyChanged(PI_PHYSICAL_DETONATOR_COLOR_DESCRIPTION)
				End If
			End Set
		End Property

		Private _DisplayColor As Color

		Public Const PI_DETONATOR_DISPLAY_COLOR As String = "DetonatorDisplayColor"
		''' <summary>
		''' Detonator display color
		''' </summary>

		Public Property DetonatorDisplayColor As Color
			Get
				Return _DisplayColor
			End Get
			Set(ByVal value As Color)
				' Color equality also compares how the colour was made, so a named colour replaced
				' by the same ARGB value still raises a change, while Equals compares only ToArgb.
				If _DisplayColor = value Then Return
				_DisplayColor = value
				OnPropertyChanged(PI_DETONATOR_DISPLAY_COLOR)
			End Set
		End Property

		Public Function CloneImplementation() As Object Implements ICloneable.Clone
			Return Me.Clone()
		End Function

		''' <summary>
		''' Clones the Detonator
		''' </summary>
		Public Function Clone() As Detonator
			' The copy is made by writing to memory and reading back, so it has its own lists. A
			' field that Write leaves out is not copied, and Read's uppercasing of the name and
			' its leg colour fallback also apply to the copy.
			Dim ret As Detonator
			Dim ms As New MemoryStream()
			Write(ms, CType(1000, iRing.Aegis.Base.Version))
			ms.Seek(0, SeekOrigin.Begin)
			ret = New Detonator(ms, True)
			Return ret
		End Function

		''' <summary>
		''' Checks to see if the object is dirty and should be resaved if changes have occured.
		''' <seealso cref="Reset"></seealso><seealso cref="Revert"></seealso>
		''' </summary>
		Public Function IsDirty() As Boolean Implements IDirty.IsDirty
			' Until Reset has been called the snapshot is Nothing, Equals returns False, and the
			' object reports dirty.
			Return Not Me.Equals(Me.dirty)
		End Function

		Private dirty As Detonator
		''' <summary>
		''' Designed to be used to reset an object back to its "Clean" state meaning the IsDirty method will return false prior to any property changes occuring.
		''' <seealso cref="IsDirty"></seealso><seealso cref="Revert"></seealso>
		''' </summary>
		Public Sub Reset() Implements IDirty.Reset
			' Reset stores a serialized copy, so later edits to this object's lists do not change
			' the snapshot.
			dirty = Me.Clone
		End Sub

		''' <summary>
		''' Designed to be used, if supported, to revert to the last know state (the last time Reset was called) since the last time it was reset.
		''' <seealso cref="Reset"></seealso><seealso cref="IsDirty"></seealso>
		''' </summary>
		Public Sub Revert() Implements IDirty.Revert
			Reflection.CopyProperties(dirty, Me)
		End Sub

		''' <summary>
		''' Property Changed Notification
		''' </summary>
		Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

		Protected Sub OnPropertyChanged(ByVal propertyName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End Sub

		''' <summary>
		''' Tests this detonator for equality with the specified detonator
		''' </summary>
		Public Overloads Function Equals(other As Detonator) As Boolean Implements IEquatable(Of Detonator).Equals
			' GUID is not compared either. Strings are compared ignoring case under the current
			' culture, and doubles are compared within 0.00001, so a case-only edit or a very
			' small numeric change does not count as dirty.
			If other Is Nothing Then Return False
			If Me Is other Then Return True
			With Me
				'Note DetonatorID is not checked because it gets reassigned on create (when we merge DB's) and thus should not be used in the equals check used for saving objects to the db.
				Return String.Compare(.ID, other.ID, System.StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso
				String.Compare(.MiningMethod, other.MiningMethod, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso
				String.Compare(.DataSource, other.DataSource, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso
				String.Compare(.Comments, other.Comments, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso
				String.Compare(.PhysicalDetonatorColorDescription, other.PhysicalDetonatorColorDescription, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso
				String.Compare(.ManufacturerName, other.ManufacturerName, StringComparison.CurrentCultureIgnoreCase) = 0 AndAlso
				IsPyrotechnic.Equals(other.IsPyrotechnic) AndAlso
				DelayScatter.EffectivelyEquals(other.DelayScatter, 0.00001) AndAlso
				ElectronicMaxDelay.EffectivelyEquals(other.ElectronicMaxDelay, 0.00001) AndAlso
				SlackLength.EffectivelyEquals(other.SlackLength, 0.00001) AndAlso
				DetonatorDisplayColor.ToArgb = other.DetonatorDisplayColor.ToArgb AndAlso
				SequenceUtils.AreEnumerablesEqual(PyrotechnicDelays, other.PyrotechnicDelays) AndAlso
				SequenceUtils.AreEnumerablesEqual(LegLengths, other.LegLengths)
			End With
		End Function

		''' <include file='../documentation.xml' path='documentation/members[@name="Equals"]/*'/>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			If obj Is Nothing Then Return False
			If Not TypeOf obj Is Detonator Then Return False
			Return Equals(DirectCast(obj, Detonator))
		End Function

		''' <include file='../documentation.xml' path='documentation/members[@name="GetHashCode"]/*'/>
		Public Overrides Function GetHashCode() As Integer
			Return HashCodes.CreateHashCode()
		End Function

		''' <summary>
		''' Raising this level means appending the new field at the end of Write and adding a
		''' matching block gated on the new level at the end of Read; streams at older levels then
		''' leave that field at its default.
		''' </summary>
		Private Const currentLevel As Int32 = 5

		Public Sub New(ByVal DetonatorID As Int32,
					   ByVal Name As String,
					   ByVal Manufacturername As String,
					   ByVal MiningMethod As String,
					   ByVal DataSource As String,
					   ByVal Comments As String,
					   ByVal IsPyrotechnic As Boolean,
					   ByVal PyrotechnicDelays As List(Of DetonatorDelay),
					   ByVal DelayScatter As Double,
					   ByVal ElectronicMaxDelay As Double,
					   ByVal LegLengths As List(Of DetonatorLegLength),
					   ByVal slack_length As Double,
					   ByVal color As String,
					   ByVal displayColor As Color)
			' Fields are set directly, so no notifications are raised, and the lists passed in are
			' stored as the same references, not copied.
			Me.New
			_DetonatorID = DetonatorID
			_Name = Name
			_Manufacturername = Manufacturername
			_MiningMethod = MiningMethod
			_DataSource = DataSource
			_Comments = Comments
			_IsPyrotechnic = IsPyrotechnic
			_PyrotechnicDelays = PyrotechnicDelays
			_DelayScatter = DelayScatter
			_ElectronicMaxDelay = ElectronicMaxDelay
			_LegLengths = LegLengths
			_slack_length = slack_length
			_color = color
			_DisplayColor = displayColor
		End Sub

		Public Sub New()
		    _GUID = System.Guid.NewGuid().ToString()
		    _LegLengths = New List(Of DetonatorLegLength)
		    _PyrotechnicDelays = New List(Of DetonatorDelay)
		End Sub

		''' <summary>
		''' Reads the Detonator from the stream as Read does. isClone is True for the copy made by Clone.
		''' </summary>
		Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
		    Me.New()
		    Read(inputStream)
		End Sub

		''' <summary>
		''' Reads the object from binary
		''' </summary>
		Public Sub Read(ByVal inputStream As Stream) Implements IStreamable.Read

			' Both lists are created before anything is read, so after Read they are never
			' Nothing, even for a level 0 stream or a zero count, and the colour loop below always
			' has a list to walk.
			_LegLengths = New List(Of DetonatorLegLength)
			_PyrotechnicDelays = New List(Of DetonatorDelay)

			Dim br As New BinaryReader(inputStream)
			Dim objLevel As Int32 = br.ReadInt32
			VersionHelpers.CheckVersion(currentLevel, objLevel, Me.GetType.Name)
			Dim bin_reader As BinaryReader = br

			If objLevel >= 1 Then
				Dim isElectronic As Boolean = br.ReadBoolean
				If isElectronic Then
					_Manufacturername = New Supplier(inputStream).Name.ToUpper
				End If

				_DetonatorID = bin_reader.ReadInt32()
				' The name comes back uppercased, so a clone's ID can differ in case from the
				' source. Equals ignores case, which keeps IsDirty false right after Reset.
				_Name = bin_reader.ReadString.ToUpper
				_MiningMethod = bin_reader.ReadString
				_DataSource = bin_reader.ReadString
				_Comments = bin_reader.ReadString()

				_IsPyrotechnic = bin_reader.ReadBoolean
				_DelayScatter = bin_reader.ReadDouble
				_ElectronicMaxDelay = bin_reader.ReadDouble
				Dim _delay_time_interval As Double = bin_reader.ReadDouble 'dead code, compatibility support

				_color = bin_reader.ReadString

				Dim num_pyro_delays As Int32 = br.ReadInt32
				If num_pyro_delays > 0 Then
					_PyrotechnicDelays = New List(Of DetonatorDelay)
					For i As Int32 = 0 To num_pyro_delays - 1
						Dim a_detonator_delay As New DetonatorDelay(inputStream)
						If a_detonator_delay IsNot Nothing Then
							_PyrotechnicDelays.Add(a_detonator_delay)
						End If
					Next
				End If

				Dim num_leg_lengths As Int32 = br.ReadInt32
				If num_leg_lengths > 0 Then
					_LegLengths = New List(Of DetonatorLegLength)
					For i As Int32 = 0 To num_leg_lengths - 1
						Dim a_leg_length As New DetonatorLegLength(inputStream)
						If a_leg_length IsNot Nothing Then
							a_leg_length.Reset()
							_LegLengths.Add(a_leg_length)
						End If
					Next
				End If
			End If

			If (objLevel >= 2) Then
				_GUID = bin_reader.ReadString
			End If
			If (objLevel >= 3) Then
				' This runs after the Supplier branch, so for level 3 and later streams the stored
				' name replaces the uppercased supplier name.
				_Manufacturername = bin_reader.ReadString
			End If

			If objLevel >= 4 Then
				_slack_length = bin_reader.ReadDouble
			End If

			If objLevel >= 5 Then
				_DisplayColor = bin_reader.ReadColor
			End If

			' This must run after the level 5 display colour is read. Leg lengths without a colour
			' take the display colour, or HotPink when that is empty as well.
			For Each a_detonator_leg_length As DetonatorLegLength In _LegLengths
				If a_detonator_leg_length.Color = Nothing OrElse a_detonator_leg_length.Color.Name = "" Then
					a_detonator_leg_length.Color = If(_DisplayColor = Nothing OrElse String.Equals(_DisplayColor.Name, "") = True, Color.HotPink, _DisplayColor)
				End If
			Next
		End Sub

		''' <summary>
		''' Writes the object to binary
		''' </summary>
		Public Sub Write(ByVal outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
			Dim ms As New BinaryWriter(outputStream)
			' The level is written first and every field after it in the exact order Read consumes
			' them, so any change here needs the matching change in Read.
			ms.Write(currentLevel)
			With ms
				' Because False is always written, Read never takes the Supplier branch for
				' streams written here; the manufacturer name comes back through the level 3 field
				' instead.
				.Write(False) 'place holder, isElectronic no longer supported
				'end Version 0

				.Write(_DetonatorID)
				.Write(_Name)
				.Write(MiningMethod)
				.Write(_DataSource)
				.Write(Comments)

				.Write(_IsPyrotechnic)
				.Write(DelayScatter)
				.Write(ElectronicMaxDelay)
				' This fills the slot that Read consumes as the unused delay time interval;
				' dropping it would shift every later field.
				.Write(0.0)

				.Write(_color)
			End With
			If _PyrotechnicDelays Is Nothing OrElse _PyrotechnicDelays.Count = 0 Then
				ms.Write(0)
			Else
				ms.Write(_PyrotechnicDelays.Count)
				For Each a_pyro_delay As DetonatorDelay In _PyrotechnicDelays
					a_pyro_delay.Write(outputStream, saveAsReleaseVersion)
				Next
			End If

			If _LegLengths Is Nothing OrElse _LegLengths.Count = 0 Then
				ms.Write(0)
			Else
				ms.Write(_LegLengths.Count)
				For Each a_leg_length As DetonatorLegLength In _LegLengths
					a_leg_length.Write(outputStream, saveAsReleaseVersion)
				Next
			End If

			ms.Write(_GUID)
			With ms
				.Write(_Manufacturername)

				'version 4 adds slack length
				.Write(SlackLength)
				.Write(_DisplayColor)
			End With
		End Sub

		''' <summary>
		''' Returns -1, 0, 1 if this objet is less than, equal to, or greater than the comparingObject in sort order
		''' </summary>
		Public Function CompareTo(ByVal obj As Object) As Int32 Implements IComparable.CompareTo
			Dim CompareToObject As Detonator = TryCast(obj, Detonator)
			If CompareToObject IsNot Nothing Then
				' ID must not be Nothing here. Any object that is not a Detonator, including
				' Nothing, gets -1.
				Return Me.ID.CompareTo(CompareToObject.ID)
			End If
			Return -1
		End Function

		''' <summary>
		''' Returns the shortest leg length that is longer than the given length plus the slack length
		''' </summary>
		''' <returns>the leg length, or NaN if there is none</returns>
		Public Function GetLegLength(ByVal length As Double) As Double
			If _LegLengths Is Nothing Then
				Return Double.NaN
			End If

			Dim slackOffset As Double = Me.SlackLength

			'Allow slack to be NaN, as the default value.
			If Double.IsNaN(slackOffset) Then
				slackOffset = 0
			End If

			' A leg must be strictly longer than length plus slack. For example, with legs 6, 8
			' and 10, length 5 and slack 2 give an offset of 7 and return 8. Length 6 with slack 2
			' gives an offset of 8, so 8 is rejected and 10 is returned.
			Dim offset As Double = length + slackOffset
			Dim len_min As Double = Double.PositiveInfinity
			For Each a_leg_length As DetonatorLegLength In _LegLengths
				If a_leg_length.LegLength > offset AndAlso a_leg_length.LegLength < len_min Then
					len_min = a_leg_length.LegLength
				End If
			Next
			If Double.IsPositiveInfinity(len_min) Then
				Return Double.NaN
			End If

			Return len_min
		End Function

		Public Function GetLegLengthColor(ByVal leg_length As Double, ByVal default_color As Color) As Color

			Dim ret As Color
			Dim no_exact_match As Boolean = False

			If _LegLengths Is Nothing Then
				no_exact_match = True
			End If

			If no_exact_match Then
				ret = default_color
			Else
				For Each a_leg_length As DetonatorLegLength In Me.LegLengths
					' Lengths match within 0.00001. A Nothing list or no match gives
					' default_color.
					If a_leg_length.LegLength.EffectivelyEquals(leg_length, 0.00001) Then
						Return a_leg_length.Color
					End If
				Next
				Return default_color
			End If

			Return ret
		End Function

		''' <summary>
		''' Returns the first longest leg length of the leg length list
		''' </summary>
		Public Function GetMaxLegLength() As DetonatorLegLength
			Dim maxLegLength As DetonatorLegLength = Nothing
			For Each a_leg_length As DetonatorLegLength In LegLengths
				' The strict comparison keeps the first of equal longest legs. An empty list
				' returns Nothing, and LegLengths must not be Nothing.
				If maxLegLength Is Nothing OrElse a_leg_length.LegLength > maxLegLength.LegLength Then
					maxLegLength = a_leg_length
				End If
			Next
			Return maxLegLength
		End Function

		''' <summary>
		''' Is there a delay in this det with the delay number
		''' </summary>
		Public Function DelayNumberExists(ByVal delay_number As Integer) As Boolean

			If PyrotechnicDelays Is Nothing Then Return False
			' CInt rounds half to even, so delay numbers 1.5 and 2.5 both match 2.
			Return PyrotechnicDelays.Where(Function(d) CInt(d.DelayNumber) = delay_number).Any

		End Function

		''' <summary>
		''' Return the real delay based on the given delay number
		''' </summary>
		Public Function GetDelayFromDelayNumber(ByVal delay_number As Double) As Double

			If Double.IsInfinity(delay_number) Then Return Double.NaN

			If IsPyrotechnic = False Then Return Double.NaN

			' PyrotechnicDelays must not be Nothing when IsPyrotechnic is set. The first delay
			' within 0.00001 wins.
			Dim d As DetonatorDelay = PyrotechnicDelays.FirstOrDefault(Function(p) p.DelayNumber.EffectivelyEquals(delay_number, 0.00001))
			If d IsNot Nothing Then
				Return d.DelayTime
			Else
				Return Double.NaN
			End If

		End Function

		Public Overridable Function GetDelayNumberFromDelayTime(ByVal delay As Double) As Double
			If Double.IsInfinity(delay) Then Return Double.NaN

			If Not IsPyrotechnic Then Return Double.NaN
			Dim i As Integer = -1
			' Only a delay whose current-culture string parses as an Int32 can match. For example,
			' 25.0 formats as "25" and matches a DelayTime of exactly 25, while 25.5 never matches
			' and gives NaN.
			Dim parsed As Boolean = Integer.TryParse(delay.ToString(), i)
			Dim d As DetonatorDelay = PyrotechnicDelays.FirstOrDefault(Function(p) Not Double.IsNaN(delay) AndAlso parsed AndAlso p.DelayTime = i)
			If d IsNot Nothing Then
				Return d.DelayNumber
			End If
			Return Double.NaN
		End Function

		''' <summary>
		''' Returns the DelayNumber as an integer for the given delay time.
		''' </summary>
		''' <param name="delayTime">the delay to find the DelayNumber for and return</param>
		''' <returns>the DelayNumber for the DelayTime, or -1 if no Pyrotechnic Delay matches.</returns>
		Public Function GetDelayNumberIntegerFromDelayTime(delayTime As Double) As Integer
			If Double.IsInfinity(delayTime) Then Return -1
			If Not IsPyrotechnic Then Return -1

			Dim i As Integer = -1
			' Same rule as GetDelayNumberFromDelayTime: a delay time that is not a whole number
			' never matches and gives -1.
			Dim parsed As Boolean = Integer.TryParse(delayTime.ToString(), i)
			Dim d As DetonatorDelay = PyrotechnicDelays.FirstOrDefault(Function(p) Not Double.IsNaN(delayTime) AndAlso parsed AndAlso p.DelayTime = i)
			If d IsNot Nothing Then
				' A NaN delay number also maps to -1; any other value is rounded half to even by
				' CInt.
				Return If(Double.IsNaN(d.DelayNumber), -1, CInt(d.DelayNumber))
			Else
				Return -1
			End If
		End Function

		Public Overrides Function ToString() As String
			Return String.Format("Detonator: ID={0}, UID={1}", ID, DetonatorID)
		End Function

	End Class

End Namespace
