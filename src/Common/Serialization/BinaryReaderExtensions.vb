Imports System.IO
Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Serialization
''' <summary>
''' Drawing and geometry reads on a plain BinaryReader, for every file (the module is a project
''' import). Each hands on to ExtendedBinaryReader over the same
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
End Namespace
