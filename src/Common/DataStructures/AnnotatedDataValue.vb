' Holds a number with a text description and a timestamp, and moves it through binary streams, a
' plain transfer object and a change-tracking snapshot. Write puts a version number first, then
' the description, value and timestamp ticks, and Read expects that same order. Clone relies on
' this pairing, copying by a round trip through a memory stream. Reset stores such a clone as the
' snapshot, and IsDirty compares against it with Equals, which ignores the timestamp.
' GetDataSaveObject and LoadFromSaveObject convert to and from the DataSaveClass shape, carrying
' the timestamp as ticks.
Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports ZaltaLor.Common.Core.Attributes
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Extensions


Namespace Common.DataStructures

	Partial Public Class AnnotatedDataValue
		Implements INotifyPropertyChanged
		Implements IEquatable(Of AnnotatedDataValue)
		Implements IStreamable
		Implements IDirty
		Implements ICloneable

		Public ReadOnly Property Value As Double
		Public Const PI_VALUE As String = "Value"
		Public ReadOnly Property Description As String
		Public Const PI_DESCRIPTION As String = "Description"

		Public ReadOnly Property TimeStamp As Date
		Public Const PI_TIMESTAMP As String = "Timestamp"

		''' <summary>
		''' Fills the instance from a stream in the layout Write produces, so the stream's position
		''' must be at the version number.
		''' </summary>
		Public Sub New(inputStream As Stream)
			Read(inputStream)
		End Sub

		''' <summary>
		''' Stamped with the current UTC time.
		''' </summary>
		Public Sub New(value As Double, description As String)
			Me.New(value, description, Date.UtcNow)
		End Sub

		Public Sub New(value As Double, description As String, timeStamp As Date)
			_Value = value
			_Description = description
			_TimeStamp = timeStamp
		End Sub

		Public ReadOnly Property TimeString As String
			Get
				' Ticks restored by Read or LoadFromSaveObject come back with an unspecified kind,
				' which ToLocalTime treats as UTC, so the shift to local time still applies.
				Return _TimeStamp.ToLocalTime.ToString(CultureInfo.InvariantCulture)
			End Get
		End Property

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		''' <summary>
		''' this notifies our interested clients that the given property has been changed
		''' </summary>
		''' <param name="propertyName">which property?</param>
		Protected Sub OnPropertyChanged(ByVal propertyName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End Sub

		''' <summary>
		''' Version tag that Write puts first on every stream, and the newest layout Read
		''' understands.
		''' </summary>
		Private Const READ_VERSION As Integer = 3

#Region "IStreamable Members"

		Public Sub Read(inputStream As Stream) Implements IStreamable.Read
			Dim readFromStream = New BinaryReader(inputStream)
			Dim streamVersion = readFromStream.ReadInt32()
			VersionHelpers.CheckVersion(READ_VERSION, streamVersion, Me.GetType().Name)
			With readFromStream
				_Description = .ReadString
				_Value = .ReadDouble
				' Version 2 streams carry the timestamp as text, while version 3 and later carry
				' ticks. An older version reads no timestamp and leaves it unset.
				If streamVersion = 2 Then _TimeStamp = Convert.ToDateTime(.ReadString)
				If streamVersion >= 3 Then _TimeStamp = New Date(.ReadInt64())
			End With
		End Sub

		Public Sub Write(outputStream As Stream, saveAsReleaseVersion As Version) Implements IStreamable.Write
			Dim writeToStream = New BinaryWriter(outputStream)
			' Always writes the current version, so anything written here is read back by the
			' version 3 branch of Read.
			writeToStream.Write(READ_VERSION)
			With writeToStream
				.Write(_Description)
				.Write(_Value)
				.Write(_TimeStamp.Ticks)
			End With
		End Sub

#End Region

#Region "IDirty Members"

		Private _clone As AnnotatedDataValue = Nothing

		Public Function IsDirty() As Boolean Implements IDirty.IsDirty
			' Before Reset has stored a snapshot, _clone is Nothing and Equals returns False, so
			' the value reports dirty. A change to the timestamp alone never makes it dirty.
			Return Not Equals(_clone)
		End Function

		Public Sub Reset() Implements IDirty.Reset
			_clone = Clone()
		End Sub

		Public Sub Revert() Implements IDirty.Revert
			Reflection.CopyProperties(_clone, Me)
		End Sub

#End Region

#Region "ICloneable Members"

		Public Function CloneImplementation() As Object Implements ICloneable.Clone
			Return Clone()
		End Function

		Public Function Clone() As AnnotatedDataValue
			' Copies by serialising to memory and reading back, so every field Write emits is
			' carried over, including the timestamp.
			Dim cloneStream = New MemoryStream()
			Write(cloneStream, CType(1000, Version))
			cloneStream.Seek(0, SeekOrigin.Begin)
			Return New AnnotatedDataValue(cloneStream)
		End Function

#End Region

#Region "IEquatable(Of AnnotatedDataValue) Members"

		Public Overloads Function Equals(other As AnnotatedDataValue) As Boolean Implements IEquatable(Of AnnotatedDataValue).Equals
			If ReferenceEquals(Me, other) Then Return True
			If other Is Nothing Then Return False
			' The description matches ignoring case under the current culture, and the value
			' matches within the 0.00001 tolerance. The timestamp is not compared.
			Return _
			  String.Compare(Description, other.Description, StringComparison.CurrentCultureIgnoreCase) = 0 _
			AndAlso _
			  Value.EffectivelyEquals(other.Value, 0.00001)
		End Function

#End Region

		Public Overrides Function Equals(obj As Object) As Boolean
			If obj Is Nothing Then Return False
			If Not TypeOf (obj) Is AnnotatedDataValue Then Return False
			Return Equals(DirectCast(obj, AnnotatedDataValue))
		End Function

		Public Overrides Function GetHashCode() As Integer
			' Only the description, hashed ignoring case as Equals compares it: the value matches
			' within a tolerance and the timestamp takes no part in equality.
			Return StringUtils.IgnoreCaseHash(_Description)
		End Function

		Public Overrides Function ToString() As String
			Return String.Format("Value: {0}; Description: {1}", Value, Description)
		End Function

		''' <summary>
		''' Plain transfer shape with settable properties, holding the timestamp as ticks.
		''' </summary>
		Public Class DataSaveClass
			Property Description As String
			Property Value As Double
			Property TimeStamp As Long
		End Class

		Public Function GetDataSaveObject() As DataSaveClass
			Dim ret As DataSaveClass = New DataSaveClass()
			With ret
				.Description = _Description
				.Value = _Value
				.TimeStamp = _TimeStamp.Ticks
			End With
			Return ret
		End Function

		Public Shared Function LoadFromSaveObject(ByVal transferObject As DataSaveClass) As AnnotatedDataValue
			' A missing transfer object yields Nothing rather than an instance.
			If transferObject Is Nothing Then Return Nothing
			Return (New AnnotatedDataValue(transferObject.Value, transferObject.Description, New Date(transferObject.TimeStamp)))
		End Function

	End Class

End Namespace
