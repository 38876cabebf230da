Imports System.IO
Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Serialization
''' <summary>
''' Geometry reads on a plain BinaryReader. Each hands on to ExtendedBinaryReader over the same
''' stream (BinaryReader reads no further ahead than each value, so the position is shared); the
''' helper reader is not disposed, which would close the caller's stream.
''' </summary>
Public Module BinaryReaderExtensions

    Private Function Extended(reader As BinaryReader) As ExtendedBinaryReader
        Return If(TryCast(reader, ExtendedBinaryReader), New ExtendedBinaryReader(reader.BaseStream))
    End Function

    <Extension()>
    Public Function ReadPoint3(reader As BinaryReader) As Point3
        Return Extended(reader).ReadPoint3()
    End Function

    <Extension()>
    Public Function ReadPoint2(reader As BinaryReader) As Point2
        Return Extended(reader).ReadPoint2()
    End Function

    <Extension()>
    Public Function ReadVector3(reader As BinaryReader) As Vector3
        Return Extended(reader).ReadVector3()
    End Function

    <Extension()>
    Public Function ReadPointF(reader As BinaryReader) As PointF
        Return Extended(reader).ReadPointF()
    End Function

End Module
End Namespace
