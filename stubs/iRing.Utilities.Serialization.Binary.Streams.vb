' Stands in for the maker's iRing.Utilities.Serialization.Binary (outside code that cannot be had):
' the version check and the BinaryReader/BinaryWriter extensions for drawing types. Each hands on
' to the project's ExtendedBinaryReader/ExtendedBinaryWriter, which hold the same logic.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Serialization

Namespace Global.iRing.Utilities.Serialization.Binary

    Public NotInheritable Class VersionHelpers
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws when version_read is not between 1 and current_version.
        ''' </summary>
        Public Shared Sub CheckVersion(current_version As Integer, version_read As Integer, object_name As String)
            ExtendedBinaryReader.CheckVersion(current_version, version_read, object_name)
        End Sub
    End Class

    ''' <summary>
    ''' The reader given is used as it is when it already is an ExtendedBinaryReader; otherwise an
    ''' ExtendedBinaryReader reads the same stream. BinaryReader reads no further ahead than each
    ''' value, so both stay at the same position. The helper reader is not disposed, which would
    ''' close the caller's stream.
    ''' </summary>
    Public Module BinaryReaderExtensions
        Private Function Extended(reader As BinaryReader) As ExtendedBinaryReader
            Return If(TryCast(reader, ExtendedBinaryReader), New ExtendedBinaryReader(reader.BaseStream))
        End Function

        <Extension()>
        Public Function ReadColor(reader As BinaryReader) As Color
            Return Extended(reader).ReadColor()
        End Function

        <Extension()>
        Public Function ReadFont(reader As BinaryReader) As Font
            Return Extended(reader).ReadFont()
        End Function

        <Extension()>
        Public Function ReadImage(reader As BinaryReader) As Image
            Return Extended(reader).ReadImage()
        End Function

        <Extension()>
        Public Function ReadDate(reader As BinaryReader) As Date
            Dim e As ExtendedBinaryReader = Extended(reader)
            Return e.ReadDate(e)
        End Function
    End Module

    ''' <summary>
    ''' Writes through an ExtendedBinaryWriter on the same stream (BinaryWriter holds no buffer of
    ''' its own, so the order of the bytes is kept). The helper writer is not disposed.
    ''' </summary>
    Public Module BinaryWriterExtensions
        Private Function Extended(writer As BinaryWriter) As ExtendedBinaryWriter
            Return If(TryCast(writer, ExtendedBinaryWriter), New ExtendedBinaryWriter(writer.BaseStream))
        End Function

        <Extension()>
        Public Sub Write(writer As BinaryWriter, value As Color)
            Extended(writer).Write(value)
        End Sub

        <Extension()>
        Public Sub Write(writer As BinaryWriter, value As Font)
            Extended(writer).Write(value)
        End Sub

        <Extension()>
        Public Sub Write(writer As BinaryWriter, value As Image)
            Extended(writer).Write(value)
        End Sub

        <Extension()>
        Public Sub Write(writer As BinaryWriter, value As Date)
            Extended(writer).Write(value)
        End Sub
    End Module

End Namespace
