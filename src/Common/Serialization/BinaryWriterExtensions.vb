Imports System.IO
Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Serialization
''' <summary>
''' Drawing and geometry writes on a plain BinaryWriter, for every file (the module is a project
''' import), through an ExtendedBinaryWriter on the same stream
''' (BinaryWriter holds no buffer of its own, so the byte order is kept). The helper writer is not
''' disposed.
''' </summary>
Public Module BinaryWriterExtensions

    Private Function Extended(writer As BinaryWriter) As ExtendedBinaryWriter
        Return If(TryCast(writer, ExtendedBinaryWriter), New ExtendedBinaryWriter(writer.BaseStream))
    End Function

    <Extension()>
    Public Sub Write(writer As BinaryWriter, point As Point3)
        Extended(writer).Write(point)
    End Sub

    <Extension()>
    Public Sub Write(writer As BinaryWriter, point As Point2)
        Extended(writer).Write(point)
    End Sub

    <Extension()>
    Public Sub Write(writer As BinaryWriter, vector As Vector3)
        Extended(writer).Write(vector)
    End Sub

    <Extension()>
    Public Sub Write(writer As BinaryWriter, point As PointF)
        Extended(writer).Write(point)
    End Sub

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
