Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.Geometry.Transformations

Namespace Common.Core
Public Module RingFactory

    ''' <summary>
    ''' Creates a transformed clone of the source ring.
    ''' Use this method when calling the Transform sub may result in Holes becoming childless (with no parent ring).
    ''' </summary>
    ''' <param name="source_ring"></param>
    ''' <param name="transformation"></param>
    ''' <returns>A newly instantiated partially cloned ring object satisfying the transformation.</returns>
    ''' <remarks></remarks>
    Public Function CreateTransformedRing(source_ring As Ring, transformation As Matrix4) As Ring

        ' Clone supplies the ring's other fields; holes and pivot points are then rebuilt as
        ' transformed copies, so the result never shares hole objects with the source ring.
        Dim cloned_ring As Ring = source_ring.Clone
        cloned_ring.Holes.Clear()
        cloned_ring.PivotPoints.Clear()

        For Each h As Hole In source_ring.Holes
            cloned_ring.Holes.Add(h.TransformHole(transformation))
        Next

        For Each p As Point3 In source_ring.PivotPoints
            cloned_ring.PivotPoints.Add(p.transform(transformation.Rows))
        Next

        cloned_ring.Slot = CreateTransformedSlot(source_ring.Slot, transformation)

        Return cloned_ring

    End Function

    Public Function BinaryStreamClone(ring As Ring) As Ring

        Dim _ms As New IO.MemoryStream

        ' The ring round-trips through the current binary format, so the copy holds only what
        ' Write stores.
        RingSerialization.Write(ring, _ms, iRing.Aegis.Base.Version.Latest)
        ' Write leaves the position at the end; without rewinding, Read would start past the data.
        _ms.Seek(0, IO.SeekOrigin.Begin)

        Return RingSerialization.Read(_ms)

    End Function

    Public Function FromBinaryStream(inputStream As System.IO.Stream) As Ring

        Return RingSerialization.Read(inputStream)

    End Function

End Module
End Namespace
