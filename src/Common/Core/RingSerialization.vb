' Reads and writes a ring as a versioned binary record: an Int32 version, then ID, holes, pivot
' points, plane and sequencing flag, then the sections added in versions 10, 11 and 12. Write
' always emits the CURRENT_VERSION layout. Read dispatches on the stored version to one of two
' readers, so older streams still load. Holes and slots go through their own serializers on the
' same stream, so every section must be read in exactly the order it was written.
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Serialization

Namespace Common.Core
''' <summary>
''' Allows easy serialization of a ring object to file or memory stream.
''' Development checklist:
''' 1) When modifying/increasing the version of the binary format being written, update the const CURRENT_VERSION to match.
''' </summary>
''' <remarks></remarks>
Public Module RingSerialization

    Private Const CURRENT_VERSION As Integer = 12

    Public Function Read(inputStream As IO.Stream) As Ring

        Dim br As IO.BinaryReader
        Dim version As Integer
        Dim ring As Ring = Nothing

        br = New IO.BinaryReader(inputStream)
        version = br.ReadInt32()
        ' Only the version is read here; each helper below opens its own BinaryReader on the same
        ' stream and continues from the position just after it.
        VersionHelpers.CheckVersion(CURRENT_VERSION, version, My.Resources.MsgInvalidRingStreamVersion)

        ' A version matching neither branch leaves ring as Nothing, which Read then returns.
        If version <= 8 Then
            ring = ReadFromStreamV8OrEarlier(inputStream, version)
        ElseIf version = 9 OrElse version = 10 OrElse version = 11 OrElse version = CURRENT_VERSION Then
            ring = ReadV9toV12(inputStream, version)
        End If

        Return ring

    End Function

    Public Function ReadFromStreamV8OrEarlier(inputStream As IO.Stream, version As Integer) As Ring
        Dim ring As Ring

        Dim br As IO.BinaryReader = New IO.BinaryReader(inputStream)
        Dim ringID As String = br.ReadString()
        ring = New Ring(ringID)

        Dim hlist = HoleSerialization.ReadHolesFromStream(inputStream, version)
        ring.Holes.AddRange(hlist)

        ' The UInt16 count becomes an inclusive upper bound: a stored 3 gives plistcount 2 and
        ' reads points 0 to 2, while a stored 0 gives -1 and the loop is skipped.
        Dim plistcount As Integer = (br.ReadUInt16() - 1)

        For i As Integer = 0 To plistcount
            ring.PivotPoints.Add(br.ReadPoint3)
        Next

        Dim planeNormal As New Vector3(br.ReadDouble(), br.ReadDouble(), br.ReadDouble())
        ring.plane = New Plane3(planeNormal, br.ReadDouble())

        ''version 6+
        If version >= 6 Then
            ring.AutomaticallySequenced = br.ReadBoolean()

            If version = 6 Then
                'moved to influence surface
                Dim margincount As Integer = br.ReadInt32() - 1
                ' The pivot type and margin values are read only to move the stream past them;
                ' neither is kept on the ring.
                For mi As Integer = 0 To margincount
                    Dim pivotType = br.ReadInt32
                    Dim marginvalue = br.ReadInt32
                Next
            End If

        End If

        Return ring

    End Function

    Public Function ReadV9toV12(inputStream As IO.Stream, version As Integer) As Ring
        Dim br As IO.BinaryReader
        Dim ring As Ring = Nothing
        Dim ringID As String
        Dim holeCount As Int32

        br = New IO.BinaryReader(inputStream)
        If version >= 9 Then
            ringID = br.ReadString()
            ring = New Ring(ringID)

            ' From version 9 the holes follow an Int32 count and are read one at a time through
            ' HoleFactory, not through the version-aware list reader used above.
            holeCount = br.ReadInt32()
            For i = 0 To holeCount - 1
                ring.Holes.Add(HoleFactory.FromBinaryStream(inputStream))
            Next

            Dim pivotPointCount As Integer = br.ReadInt32()
            For i = 0 To pivotPointCount - 1
                ring.PivotPoints.Add(br.ReadPoint3())
            Next

            Dim planeNormal As Vector3 = br.ReadVector3()
            Dim planeD As Double = br.ReadDouble()
            ring.plane = New Plane3(planeNormal, planeD)

            ring.AutomaticallySequenced = br.ReadBoolean()
        End If

        If version >= 10 Then
            ring.UseFixedPivots = br.ReadBoolean()

            Dim fixedPivotsCount As Integer = br.ReadInt32
            ' A zero count leaves FixedPivots as the Ring constructor set it rather than assigning
            ' an empty list.
            If fixedPivotsCount > 0 Then
                ring.FixedPivots = New List(Of Pivot)

                For i = 1 To fixedPivotsCount
                    Dim pos As Point2 = br.ReadPoint2()
                    Dim count As Integer = br.ReadInt32()
                    ' Each fixed pivot is rebuilt from its local point and maximum hole count
                    ' only; the first constructor argument is passed as Nothing.
                    ring.FixedPivots.Add(New Pivot(Nothing, pos, count))
                Next

            End If

        End If

        'version 11 -> additional field

        If version >= 11 Then
            Dim udlCount As Integer = br.ReadInt32()
            Dim r = New List(Of Hole)()

            For i = 0 To udlCount - 1
                r.Add(HoleFactory.FromBinaryStream(inputStream))
            Next
            ' Unlike FixedPivots, UnDrilledHoles is always replaced for version 11 and later, by
            ' an empty list when the count is zero.
            ring.UnDrilledHoles = r
        End If

        If version >= 12 Then
            ' This flag, written by Write, tells whether a slot record follows; when it is false,
            ' Slot keeps its default.
            If br.ReadBoolean Then
                ring.Slot = SlotSerialization.Read(inputStream)
            End If
        End If

        Return ring

    End Function

    ''' <summary>
    ''' The header always carries CURRENT_VERSION; saveAsReleaseVersion is only forwarded to the
    ''' hole and slot serializers.
    ''' </summary>
    Public Sub Write(ring As Ring, outputStream As IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)

        If ring Is Nothing Then
            Throw New Exception(My.Resources.MsgCannotCreateStreamEmptyRing)
        End If

        Dim bw As New IO.BinaryWriter(outputStream)

        ''fixed section
        ''1. version
        bw.Write(CURRENT_VERSION)     'write version

        'main information
        'write common information section
        '0. ring id
        bw.Write(If(ring.ID Is Nothing, String.Empty, ring.ID))

        '1. holes
        Dim holesCount As Integer = If(ring.Holes Is Nothing, 0, ring.Holes.Where(Function(ByVal h As Hole) h IsNot Nothing).Count)
        ' Counts skip Nothing entries so the number written equals the number of records that
        ' follow, which the reader uses to know when to stop.
        bw.Write(holesCount)

        If holesCount > 0 Then
            For Each h As Hole In ring.Holes
                If h Is Nothing Then Continue For
                HoleSerialization.Write(h, outputStream, saveAsReleaseVersion)
            Next
        End If

        ''pivot points
        '' IMPORTANT: Make sure that ReadV9toV12 keeps in sync with this part of the code
        Dim holesWithPivot As Integer = If(ring.PivotPoints Is Nothing, 0, ring.PivotPoints.Where(Function(ByVal pp As Point3) pp IsNot Nothing).Count)
        bw.Write(holesWithPivot)

        If holesWithPivot > 0 Then
            For Each pp As Point3 In ring.PivotPoints
                If pp Is Nothing Then Continue For
                bw.Write(pp)
            Next
        End If

        ''ring plane
        Dim plane As Plane3 = ring.plane
        ' A missing plane is written as one built from the origin and a zero vector, so the reader
        ' always finds a normal and distance at this position.
        If plane Is Nothing Then
            plane = New Plane3(Point3.Origin, Vector3.Zero)
        End If
        bw.Write(plane.normal)
        bw.Write(plane.d)
        bw.Write(ring.AutomaticallySequenced)

        'Version 10
        bw.Write(ring.UseFixedPivots)

        'Version 10
        Dim validFixedPivotsCount As Integer = If(ring.FixedPivots IsNot Nothing, ring.FixedPivots.Where(Function(fp) fp IsNot Nothing).Count, 0)
        bw.Write(validFixedPivotsCount)
        If (validFixedPivotsCount > 0) Then
            For Each fp As Pivot In ring.FixedPivots
                If (fp IsNot Nothing) Then
                    bw.Write(fp.LocalPoint)
                    bw.Write(fp.MaximumHoleCount)
                End If
            Next
        End If

        'Version 11
        Dim udlCount As Integer = If(ring.UnDrilledHoles IsNot Nothing, ring.UnDrilledHoles.Where(Function(h) h IsNot Nothing).Count, 0)
        bw.Write(udlCount)

        If (ring.UnDrilledHoles IsNot Nothing) Then
            For Each h As Hole In ring.UnDrilledHoles
                If h Is Nothing Then Continue For
                HoleSerialization.Write(h, outputStream, saveAsReleaseVersion)
            Next
        End If

        'version 12

        'store slot info
        Dim hasSlot As Boolean = ring.Slot IsNot Nothing
        bw.Write(hasSlot)
        If hasSlot Then
            SlotSerialization.Write(ring.Slot, outputStream, saveAsReleaseVersion)
        End If

        ' The writer is flushed but not disposed, so the stream stays open; BinaryStreamClone
        ' relies on this to seek back and read it.
        bw.Flush()


    End Sub

End Module
End Namespace
