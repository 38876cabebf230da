Imports System.IO
Imports ZaltaLor.Common.Serialization.BinaryReaderExtensions
Imports ZaltaLor.Common.Serialization.BinaryWriterExtensions

Namespace Common.Math.Geometry
Public Module PolylineBinarySerialization

    Const VERSION As Integer = 1

    Public Function Read(inputStream As Stream) As Polyline

        ' The reader is not disposed, so the caller's stream stays open after reading.
        Dim br As BinaryReader = New BinaryReader(inputStream)

        'Now read in the properties of the class.
        Dim readVersion As Integer = br.ReadInt32()
        iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(VERSION, readVersion, "ZaltaLor::Polyline")

        Dim list As New List(Of Point3)
        Dim dr As BinaryReader = Nothing
        ' Only the version 1 layout is read: Int32 version, Boolean flag, Int32 count, then count
        ' points. Otherwise the list stays empty.
        If readVersion = 1 Then
            dr = br
            If br.ReadBoolean() Then
                'Point_List
                Dim listCount As Integer = br.ReadInt32
                'Thes deserialized points are flat, (not decriptized) thus the TrueCenter is already included,
                'no need to remove twice!
                Dim listindex As Integer = 0
                ' A count of zero or less reads no points.
                Do While listindex <= listCount - 1
                    list.Add(br.ReadPoint3())
                    listindex += 1
                Loop
            End If
        End If
        'An open polyline must always have at least two points. 
        If list.Count = 1 Then list.Add(list(0))

        dr = Nothing

        Return New Polyline(list)

    End Function

    Public Sub Write(p As Polyline, outputStream As IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)

        ' A null polyline writes nothing, not even the version, so Read on that stream reaches end
        ' of stream.
        If p Is Nothing Then Exit Sub

        'The BinaryWriter will default to UTF8 encoding
        Dim bw As BinaryWriter = New BinaryWriter(outputStream)

        'First thing to be written is always the version.
        bw.Write(VERSION)
        Dim dw As BinaryWriter = bw

        ' The flag, count and point order must match what Read expects.
        dw.Write(p.Points IsNot Nothing)
        If p.Points IsNot Nothing Then
            dw.Write(p.Points.Count)
            For Each pnt As Point3 In p.Points
                dw.Write(pnt)
            Next
        End If

        dw = Nothing

    End Sub

End Module
End Namespace
