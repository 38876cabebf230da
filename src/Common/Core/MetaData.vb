' Records when an item was created, surveyed and last updated, and by whom, and stores these
' stamps as a versioned binary record. Write emits the Int32 class version and then chains
' WritePropertiesToVersion4 down through 3, 2 and 1. Fields therefore land in the order
' DateCreated, DateSurveyed, DateUpdated, CreatedBy, UpdatedBy, each behind a Boolean presence
' flag. Read takes the stored version and calls the matching reader, which chains down the same
' way, so older records fill only the fields they carried.
Option Strict On

Imports System.IO
Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces
Imports iRing.Utilities

Namespace Common.Core
Public Class MetaData
	Implements IStreamable

	''' <summary>
	''' Stamped at the head of every record and used by Read to choose a layout; a new layout needs
	''' a new read/write pair and a matching Case in Read.
	''' </summary>
	Private Const CLASS_VERSION As Integer = 4

#Region "Properties"

	Public Property DateCreated As DateTime?

	Public Property DateSurveyed As DateTime?

	Public Property DateUpdated As DateTime?

	Public Property CreatedBy As String

	Public Property UpdatedBy As String

#End Region

#Region "Methods"

	''' <summary>
	''' Sets creator and updater to the current OS user name and both dates to UTC now, each read
	''' separately; DateSurveyed is left unset.
	''' </summary>
	Public Sub Initialize()
		DateCreated = DateTime.UtcNow
		DateUpdated = DateTime.UtcNow
		CreatedBy = Environment.UserName
		UpdatedBy = Environment.UserName
	End Sub

	Public Sub Update()
		UpdatedBy = Environment.UserName
		DateUpdated = DateTime.UtcNow
	End Sub

	''' <summary>
	''' ToLocalTime treats a stored date of Unspecified kind as UTC, and ToString uses the current
	''' culture's default pattern.
	''' </summary>
	Public Function DateCreatedInLocalTime() As String

		Dim dateCreatedObj As DateTime? = DateCreated
		If Not dateCreatedObj.HasValue Then
			Return String.Empty
		End If
		Dim dateCreatedValue As DateTime = dateCreatedObj.Value
		dateCreatedValue = dateCreatedValue.ToLocalTime()
		Return dateCreatedValue.ToString()

	End Function

	Public Function DateUpdatedInLocalTime() As String

		Dim dateUpdatedObj As DateTime? = DateUpdated
		If Not dateUpdatedObj.HasValue Then
			Return String.Empty
		End If
		Dim dateUpdatedValue As DateTime = dateUpdatedObj.Value
		dateUpdatedValue = dateUpdatedValue.ToLocalTime()
		Return dateUpdatedValue.ToString()

	End Function

	''' <summary>
	''' The newest layout is always written, whatever release version is requested.
	''' </summary>
	Public Sub Write(outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write

		Dim bw As BinaryWriter = New BinaryWriter(outputStream)

		bw.Write(CLASS_VERSION)

		WritePropertiesToVersion4(bw)

	End Sub

	''' <summary>
	''' A False flag means no value follows, so the next flag is read at once; the reads must match
	''' the writer's order exactly, or every later field would be misaligned.
	''' </summary>
	Private Sub ReadPropertiesFromVersion1(ByRef binaryReader As BinaryReader)

		Dim hasValue As Boolean = binaryReader.ReadBoolean()

		If hasValue Then

			DateCreated = binaryReader.ReadDate()

		End If

		hasValue = binaryReader.ReadBoolean()

		If Not hasValue Then

			Return

		End If

		DateSurveyed = binaryReader.ReadDate()

	End Sub

	Private Sub WritePropertiesToVersion1(ByRef binaryWriter As BinaryWriter)

		binaryWriter.Write(DateCreated.HasValue)

		If DateCreated.HasValue Then

			binaryWriter.Write(DateCreated.Value)

		End If

		binaryWriter.Write(DateSurveyed.HasValue)

		If DateSurveyed.HasValue Then

			binaryWriter.Write(DateSurveyed.Value)

		End If

	End Sub

	''' <summary>
	''' Fields are positional, so the version 1 fields must be consumed before DateUpdated's flag.
	''' </summary>
	Private Sub ReadPropertiesFromVersion2(ByRef binaryReader As BinaryReader)

		ReadPropertiesFromVersion1(binaryReader)

		Dim hasValue As Boolean = binaryReader.ReadBoolean()

		If hasValue Then
			DateUpdated = binaryReader.ReadDate()
		End If

	End Sub

	Private Sub WritePropertiesToVersion2(ByRef binaryWriter As BinaryWriter)

		WritePropertiesToVersion1(binaryWriter)

		binaryWriter.Write(DateUpdated.HasValue)
		Dim hasValue As Boolean = DateUpdated.HasValue

		If Not hasValue Then

			Return

		End If

		binaryWriter.Write(DateUpdated.Value)

	End Sub

	Private Sub ReadPropertiesFromVersion3(ByRef binaryReader As BinaryReader)

		ReadPropertiesFromVersion2(binaryReader)

		Dim createdBySet = binaryReader.ReadBoolean()

		If Not createdBySet Then

			Return

		End If

		CreatedBy = binaryReader.ReadString()

	End Sub

	Private Sub WritePropertiesToVersion3(ByRef binaryWriter As BinaryWriter)

		WritePropertiesToVersion2(binaryWriter)

		' Null and empty both write False with no string. For example, CreatedBy = "" is saved as
		' just False, and reading it back leaves CreatedBy as Nothing.
		binaryWriter.Write(Not String.IsNullOrEmpty(CreatedBy))
		Dim hasCreatedBy As Boolean = Not String.IsNullOrEmpty(CreatedBy)

		If Not hasCreatedBy Then

			Return

		End If

		binaryWriter.Write(CreatedBy)

	End Sub

	Private Sub ReadPropertiesFromVersion4(ByRef binaryReader As BinaryReader)

		ReadPropertiesFromVersion3(binaryReader)

		' Same rule as CreatedBy: a missing name leaves UpdatedBy at Nothing.
		Dim changedBySet = binaryReader.ReadBoolean()

		If Not changedBySet Then

			Return

		End If

		UpdatedBy = binaryReader.ReadString()

	End Sub

	Private Sub WritePropertiesToVersion4(ByRef binaryWriter As BinaryWriter)

		WritePropertiesToVersion3(binaryWriter)

		binaryWriter.Write(Not String.IsNullOrEmpty(UpdatedBy))
		Dim hasUpdatedBy As Boolean = Not String.IsNullOrEmpty(UpdatedBy)

		If Not hasUpdatedBy Then

			Return

		End If

		binaryWriter.Write(UpdatedBy)

	End Sub

	Public Sub New()
	End Sub

	''' <summary>
	''' Reads the MetaData from the stream as Read does.
	''' </summary>
	Public Sub New(ByVal inputStream As IO.Stream)
	    ' Every property comes from the stream; none is stamped by Initialize.
	    Me.New()
	    Read(inputStream)
	End Sub

	''' <summary>
	''' Assign data from stream into the class's members.
	''' </summary>
	''' <param name="inputStream">Data stream to be read.</param>
	Public Sub Read(inputStream As Stream) Implements IStreamable.Read

		Dim bw As BinaryReader = New BinaryReader(inputStream)

		Dim classVersion As Integer = bw.ReadInt32()
		VersionHelpers.CheckVersion(CLASS_VERSION, classVersion, Me.GetType().Name)

		' Version numbers outside 1 to 4 match no Case and read nothing further. A version 2
		' record, for example, fills the three dates and leaves both names Nothing.
		Select Case classVersion

			Case 1

				ReadPropertiesFromVersion1(bw)

			Case 2

				ReadPropertiesFromVersion2(bw)

			Case 3

				ReadPropertiesFromVersion3(bw)

			Case 4

				ReadPropertiesFromVersion4(bw)

		End Select

	End Sub

#End Region

#Region "Equality"

	''' <summary>
	''' Requires the exact same runtime type, so a subclass instance never equals a plain MetaData.
	''' Two unset dates count as equal, and names compare ordinally and case-sensitively.
	''' </summary>
	Public Overrides Function Equals(obj As Object) As Boolean

		If ReferenceEquals(Me, obj) Then

			Return True

		End If

		If obj Is Nothing OrElse Not obj.GetType() Is Me.GetType() Then

			Return False

		End If

		Dim that = DirectCast(obj, MetaData)

		If Not Object.Equals(DateCreated, that.DateCreated) Then

			Return False

		End If

		If Not Object.Equals(DateSurveyed, that.DateSurveyed) Then

			Return False

		End If

		If Not Object.Equals(DateUpdated, that.DateUpdated) Then

			Return False

		End If

		If String.Equals(CreatedBy, that.CreatedBy) = False Then

			Return False

		End If

		If String.Equals(UpdatedBy, that.UpdatedBy) = False Then

			Return False

		End If

		Return True

	End Function

	Public Overrides Function GetHashCode() As Integer

		' The hash uses no property, so objects that are Equal always share it, even after their
		' fields change.
		Return HashCodes.CreateHashCode(New Object() {})

	End Function

#End Region

End Class
End Namespace
