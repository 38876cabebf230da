' Stores two optional dates in a binary stream: Write emits a version Int32 and then Write_v1's
' fields, and Read checks the version before Read_v1 consumes the fields in the same order.
Imports ZaltaLor.Common.Core.Interfaces
Imports System.IO
Imports iRing.Utilities.Serialization.Binary

Namespace Common.Core
Public Class Details
    Implements IStreamable

    Public Const PI_CREATION_DATE As String = "CreationDate"


    Property DateCreated As Date?
    Property DateSurveyed As Date?


    Const CURRENT_VERSION = 1

    Public Sub Read(inputStream As Stream) Implements IStreamable.Read


        Dim reader As New IO.BinaryReader(inputStream)

        ' For a version above 1, the method returns before reading any field, so both dates keep
        ' their prior values.
        Dim VersionToRead = reader.ReadInt32()
        VersionHelpers.CheckVersion(CURRENT_VERSION, VersionToRead, Me.GetType().Name)
        If VersionToRead > 1 Then
            Return
        End If

        Read_v1(reader)

    End Sub
    Public Sub Write(outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        Dim writer As BinaryWriter = Nothing

        writer = New BinaryWriter(outputStream)

        writer.Write(CURRENT_VERSION)
        Write_v1(writer)
    End Sub
    Sub Read_v1(ByRef reader As BinaryReader)

        ' Each date follows a Boolean presence flag; a False flag means no date bytes follow, and
        ' the property stays unchanged.
        Dim hasDateCreated = reader.ReadBoolean()
        If hasDateCreated Then DateCreated = reader.ReadDate
        Dim hasDateSurveyed = reader.ReadBoolean()
        If Not hasDateSurveyed Then Return
        DateSurveyed = reader.ReadDate
    End Sub
    Sub Write_v1(ByRef writer As BinaryWriter)
        ' For example, with the created date set and the surveyed date empty, this writes True,
        ' the date, then False.
        writer.Write(DateCreated.HasValue)
        If DateCreated.HasValue Then writer.Write(DateCreated.Value)
        writer.Write(DateSurveyed.HasValue)
        If DateSurveyed.HasValue Then writer.Write(DateSurveyed.Value)
    End Sub

End Class
End Namespace
