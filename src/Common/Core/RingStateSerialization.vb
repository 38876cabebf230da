' Saves and restores a ring's five edit-state flags as a binary record: a four-byte format number
' followed by the flags as booleans. Read checks the format number and hands the rest of the
' stream to the version-1 reader, which rebuilds a RingEditState from the flags.
Imports System.IO

Namespace Common.Core
Public Module RingStateSerialization

    Private Const thisFormat As Integer = 1

    Public Function Read(inputStream As Stream) As RingEditState
        Dim binReader As New BinaryReader(inputStream)
        Dim formatVersion As Integer = binReader.ReadInt32()
        iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(thisFormat, formatVersion, "RingEditState")
        ' Only format 1 is understood; any other number read from the stream yields Nothing rather
        ' than a state.
        If formatVersion = thisFormat Then
            Return ReadFromStreamV1(inputStream)
        Else
            Return Nothing
        End If
    End Function

    Public Function ReadFromStreamV1(inputStream As Stream) As RingEditState
        Dim binReader = New BinaryReader(inputStream)
        Dim chargesManuallyEdited As Boolean = binReader.ReadBoolean()
        Dim holesManuallyEdited As Boolean = binReader.ReadBoolean()
        Dim surveyedHolesImported As Boolean = binReader.ReadBoolean()
        Dim slotManuallyEdited As Boolean = binReader.ReadBoolean()
        Dim primersManuallyEdited As Boolean = binReader.ReadBoolean()
        Dim result As New RingEditState(chargesManuallyEdited, holesManuallyEdited, surveyedHolesImported, slotManuallyEdited,
                                        primersManuallyEdited)

        Return result
    End Function

    Public Sub Write(state As RingEditState, outputStream As Stream)
        Dim binWriter As New BinaryWriter(outputStream)
        binWriter.Write(thisFormat)
        binWriter.Write(state.HolesManuallyEdited)
        binWriter.Write(state.ChargesManuallyEdited)
        binWriter.Write(state.PrimersManuallyEdited)
        binWriter.Write(state.SlotManuallyEdited)
        binWriter.Write(state.SurveyedHolesImported)
        ' The writer is flushed but not disposed, so the caller's stream stays open and all bytes
        ' have reached it.
        binWriter.Flush()
    End Sub


End Module
End Namespace
