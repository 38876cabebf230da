' Reads and writes `Hole` objects in a versioned binary layout, with a separate pooled layout for
' lists of holes. `Read` takes an Int32 version prefix and hands the rest of the stream to the
' reader for that version. `Write` maps the target release to a stream version and only emits
' versions 5 or 6. Every per-version reader and writer opens its own `BinaryReader` or
' `BinaryWriter` on the shared stream and mixes its reads and writes with nested objects that use
' the same stream, so field order must match exactly between each Read_vN and Write_vN.
' `ReadHolesFromStream` and `WriteHolesToStream` use separate tables of explosives, primers and
' detonators that charges refer to by byte index.
Imports System.IO
Imports iRing.Utilities.Helpers.DictionaryHelpers
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Utilities.Serialization.Binary.VersionHelpers
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Serialization
Imports ZaltaLor.RingGeneration

Namespace Common.Core
    ''' <summary>
    ''' The release-to-stream map below has exactly two entries, release 71 giving stream version 5
    ''' and release 83 giving 6; `Write` picks its layout from it and `Read` checks incoming
    ''' versions against it.
    ''' </summary>
    Public Module HoleSerialization

        ''' <summary>
        ''' Dictionary: release version, to stream version.
        ''' </summary>
        ''' <remarks></remarks>
        Private ReadOnly holeVersionDictionary As New Dictionary(Of Integer, Integer)() From {
            {71, 5},
            {83, 6}}

        ''' <summary>
        ''' Reads one hole from the stream's current position and leaves the stream after the hole's
        ''' last field.
        ''' </summary>
        Public Function Read(ByVal inputStream As Stream) As Hole
            Dim reader = New BinaryReader(inputStream)
            ' The version prefix is consumed here, so each Read_vN starts at the first field after
            ' it and must not read a version itself.
            Dim streamVersion = reader.ReadInt32()

            ' The stream version is passed to `CheckVersion` along with the value the map yields
            ' for release 1000, before any hole data is read.
            CheckVersion(RetrieveValueFromSparseDictionary(holeVersionDictionary, 1000),
                         streamVersion,
                         WhereStrings.SerializationHole)

            ' Versions 3 and below share one reader that branches internally, so the version
            ' already read is passed on to it.
            If streamVersion <= 3 Then
                Return Read_v1to3(inputStream, streamVersion)
            End If

            Select Case streamVersion
                Case 4
                    Return Read_v4(inputStream)
                Case 5
                    Return Read_v5(inputStream)
                Case 6
                    Return Read_v6(inputStream)
            End Select

            ' A version that gets past the check but is above 3 and not 4, 5 or 6 returns Nothing
            ' rather than throwing, so callers must allow for a missing hole.
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes the version prefix followed by the hole, in the layout chosen for the requested
        ''' release.
        ''' </summary>
        Public Sub Write(ByVal h As Hole, ByVal outputStream As Stream,
                         ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Dim streamVersion As Integer

            Try
                ' Any failure in the release lookup becomes `VersionToWriteNotSupportedException`;
                ' for example release 71 gives 5 and release 83 gives 6.
                streamVersion = RetrieveValueFromSparseDictionary(holeVersionDictionary, CInt(saveAsReleaseVersion))
            Catch ex As Exception
                Throw New VersionToWriteNotSupportedException(h)
            End Try

            Select Case streamVersion
                Case 5
                    Write_v5(h, outputStream, saveAsReleaseVersion)
                Case 6
                    Write_v6(h, outputStream, saveAsReleaseVersion)
                ' Only layouts 5 and 6 are emitted here, even though writers for 3 and 4 exist in
                ' this module.
                Case Else
                    Throw New VersionToWriteNotSupportedException(h)
            End Select
        End Sub

        ''' <summary>
        ''' Rebuilds a hole from the three oldest layouts, reading only the fields each version had,
        ''' in the order `Write_v3` emits them for version 3.
        ''' </summary>
        Public Function Read_v1to3(ByVal inputStream As Stream, version As Int32) As Hole
            Dim reader = New BinaryReader(inputStream)

            Dim planned As HoleLine = Nothing
            Dim surveyed As HoleLine = Nothing
            Dim manuallyLocked As Boolean = False
            Dim drillingParams As DrillingParameters = Nothing

            ' Version 1 stored the planned line as flat fields rather than as a nested `HoleLine`,
            ' and had no surveyed line or lock state.
            If version = 1 Then
                Dim id = reader.ReadString()
                Dim collar = reader.ReadPoint3()
                Dim toe = reader.ReadPoint3()
                Dim diameter = reader.ReadDouble()
                Dim isLoaded = reader.ReadBoolean()
                Dim comments = reader.ReadString()

                planned = New HoleLine(id, collar, toe, diameter, isLoaded, comments)
            End If

            'planned was introduced in serialization version 2.
            If version >= 2 Then
                ' Each optional line is preceded by a Boolean presence flag and, when set, is read
                ' by `HoleLine` from the same stream.
                If reader.ReadBoolean() Then planned = New HoleLine(inputStream)
                If reader.ReadBoolean() Then surveyed = New HoleLine(inputStream)
                ' Only code 2 means manually locked; the writers store 1 for unlocked, 2 for
                ' locked and 4 for surveyed, so 1 and 4 both read back as unlocked.
                manuallyLocked = (reader.ReadInt32() = 2)
            End If

            Dim h = New Hole(planned, surveyed, manuallyLocked)

            'Pivot point was introduced in serialization version 1.
            If version >= 1 Then
                If reader.ReadBoolean() Then
                    h.PivotPoint = reader.ReadPoint3()
                End If

                Dim numberOfCharges = reader.ReadInt32()

                For i = 0 To numberOfCharges - 1
                    Dim relativeCollar = reader.ReadPoint3()
                    Dim relativeToe = reader.ReadPoint3()
                    Dim chargeExplosive = New Explosive(inputStream)
                    ' The charge's stored end points are turned into positions along the hole's
                    ' polyline, and the charge gets the polyline section between them. Its
                    ' geometry therefore follows the hole it is read into.
                    Dim chargeCollar As Double = h.Polyline.getProjectionComponent(relativeCollar)
                    Dim chargeToe As Double = h.Polyline.getProjectionComponent(relativeToe)
                    Dim chargeSegment = h.Polyline.CloneSection(chargeCollar, chargeToe)
                    ' The Double passed here is the field `Write_v3` fills from the charge's
                    ' Radius.
                    Dim myCharge = New Charge(chargeSegment, chargeExplosive, reader.ReadDouble())

                    ' The activation time is read only to advance the stream; writers put NaN in
                    ' this slot.
                    Dim timeActivated = reader.ReadDouble()
                    myCharge.BlastId = reader.ReadInt32()
                    myCharge.Sequence = reader.ReadInt32()
                    myCharge.RelativeSequence = reader.ReadInt32()

                    Dim numberOfPrimingPoints = reader.ReadInt32()

                    For j As Integer = 0 To numberOfPrimingPoints - 1
                        Dim distanceFromCollar = reader.ReadDouble()
                        Dim primeTime = reader.ReadDouble()
                        Dim numberOfPrimers = reader.ReadInt32()
                        Dim numberOfDetonators = reader.ReadInt32()

                        Dim pointPrimer As Primer = Nothing
                        ' Primer and detonator are each optional, flagged by a Boolean, mirroring
                        ' the presence flags `Write_v3` writes.
                        If reader.ReadBoolean() Then
                            pointPrimer = New Primer(inputStream)
                        End If

                        Dim pointDetonator As Detonator = Nothing
                        If reader.ReadBoolean() Then
                            pointDetonator = New Detonator(inputStream)
                        End If

                        Dim primingPoint = PrimingPointFactory.CreateWithDelay(
                            distanceFromCollar, primeTime, myCharge, pointPrimer, pointDetonator,
                            numberOfPrimers, numberOfDetonators)

                        myCharge.primingPoints.Add(primingPoint)
                    Next

                    h.addCharge(myCharge)
                Next

                ' The hole's Load flag is stored only when it has no charges, so it must be read
                ' conditionally to stay aligned with the writer.
                If numberOfCharges = 0 Then
                    h.Load = reader.ReadBoolean()
                End If
            End If

            'Drilling parameters was introduced in serialization version 3.
            If version >= 3 Then
                ' Version 3 appended optional drilling parameters; older versions leave the
                ' property Nothing.
                If reader.ReadBoolean() Then drillingParams = New DrillingParameters(inputStream)
            End If

            h.DrillingParameters = drillingParams

            Return h
        End Function

        ''' <summary>
        ''' Writes the version 3 layout that `Read_v1to3` reads back when given version 3.
        ''' </summary>
        Public Sub Write_v3(ByVal h As Hole, ByVal outputStream As Stream,
                            ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Const version = 3

            Dim writer = New BinaryWriter(outputStream)
            ' Unlike the readers, each writer emits its own version prefix, which `Read` later
            ' consumes.
            writer.Write(version)
            writer.Write(h.Planned IsNot Nothing)
            If h.Planned IsNot Nothing Then h.Planned.Write(outputStream, saveAsReleaseVersion)

            writer.Write(h.Surveyed IsNot Nothing)
            If h.Surveyed IsNot Nothing Then h.Surveyed.Write(outputStream, saveAsReleaseVersion)

            'For compatibility with older versions, write 4 if the hole has been surveyed.
            If h.IsSurveyed Then
                ' Code 4 is written for any surveyed hole whatever its lock state, and readers
                ' only recognise 2, so a surveyed and locked hole reads back unlocked.
                writer.Write(4)
            Else
                writer.Write(If(h.ManuallyLocked, 2, 1))
            End If

            writer.Write(h.PivotPoint IsNot Nothing)
            If h.PivotPoint IsNot Nothing Then
                writer.Write(h.PivotPoint)
            End If

            writer.Write(h.Charges.Count)
            For Each myCharge In h.Charges
                writer.Write(myCharge.collar)
                writer.Write(myCharge.toe)

                If myCharge.Explosive IsNot Nothing Then
                    myCharge.Explosive.Write(outputStream, saveAsReleaseVersion)
                Else
                    ' The reader always expects an explosive record, so a charge without one is
                    ' given a new default `Explosive`. This changes the charge being saved, not
                    ' just the output.
                    myCharge.Explosive = New Explosive
                    myCharge.Explosive.Write(outputStream, saveAsReleaseVersion)
                End If

                writer.Write(myCharge.Radius)
                ' Placeholder for the activation time slot, which `Read_v1to3` reads and discards.
                writer.Write(Double.NaN)

                writer.Write(myCharge.BlastId)
                writer.Write(myCharge.Sequence)
                writer.Write(myCharge.RelativeSequence)
                writer.Write(myCharge.primingPoints.Count)

                For Each point In myCharge.primingPoints
                    writer.Write(point.relativePosition)
                    writer.Write(point.PrimeTime)
                    writer.Write(point.NumberOfPrimers)
                    writer.Write(point.NumberOfDetonators)

                    writer.Write(point.Primer IsNot Nothing)
                    If point.Primer IsNot Nothing Then
                        point.Primer.Write(outputStream, saveAsReleaseVersion)
                    End If

                    writer.Write(point.Detonator IsNot Nothing)
                    If point.Detonator IsNot Nothing Then
                        point.Detonator.Write(outputStream, saveAsReleaseVersion)
                    End If
                Next
            Next

            ' Load is written only for a hole with no charges, matching the conditional read.
            Dim isLastChargeEmpty = (h.Charges.Count = 0)

            If isLastChargeEmpty Then writer.Write(h.Load)
            writer.Write(h.DrillingParameters IsNot Nothing)
            If h.DrillingParameters IsNot Nothing Then
                h.DrillingParameters.writeToStream(outputStream, saveAsReleaseVersion)
            End If
        End Sub

        ''' <summary>
        ''' Same header as version 3, but each charge is a single string handled by
        ''' `ChargeSerialization`, so the charge layout can change without changing this one.
        ''' </summary>
        Public Function Read_v4(ByVal inputStream As Stream) As Hole
            Dim reader = New BinaryReader(inputStream)
            Dim planned As HoleLine = Nothing
            Dim surveyed As HoleLine = Nothing
            Dim manuallyLocked As Boolean = False
            Dim drillingParams As DrillingParameters = Nothing

            If reader.ReadBoolean() Then planned = New HoleLine(inputStream)
            If reader.ReadBoolean() Then surveyed = New HoleLine(inputStream)

            ' Uses the same integer lock codes as versions 2 and 3, where only 2 means locked.
            manuallyLocked = (reader.ReadInt32() = 2)

            Dim h = New Hole(planned, surveyed, manuallyLocked)

            If reader.ReadBoolean() Then
                h.PivotPoint = reader.ReadPoint3()
            End If

            Dim numberOfCharges = reader.ReadInt32()
            For i = 0 To numberOfCharges - 1
                ' Each charge is read as one length-prefixed string and rebuilt by
                ' `ChargeSerialization.Deserialize` before being added to the hole.
                Dim myCharge = ChargeSerialization.Deserialize(reader.ReadString())
                h.addCharge(myCharge)
            Next

            If numberOfCharges = 0 Then h.Load = reader.ReadBoolean()

            If reader.ReadBoolean() Then
                drillingParams = New DrillingParameters(inputStream)
            End If
            h.DrillingParameters = drillingParams

            Return h
        End Function

        ''' <summary>
        ''' Writes the version 4 layout that `Read_v4` consumes, field for field.
        ''' </summary>
        Public Sub Write_v4(ByVal h As Hole, ByVal outputStream As Stream,
                            ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Const version = 4

            Dim writer = New BinaryWriter(outputStream)
            writer.Write(version)
            writer.Write(h.Planned IsNot Nothing)
            If h.Planned IsNot Nothing Then
                h.Planned.Write(outputStream, saveAsReleaseVersion)
            End If
            writer.Write(h.Surveyed IsNot Nothing)
            If h.Surveyed IsNot Nothing Then
                h.Surveyed.Write(outputStream, saveAsReleaseVersion)
            End If

            'For compatibility with older versions, write 4 if the hole has been surveyed.
            If h.IsSurveyed Then
                writer.Write(4)
            Else
                writer.Write(If(h.ManuallyLocked, 2, 1))
            End If

            writer.Write(h.PivotPoint IsNot Nothing)
            Dim hasPivotPoint = h.PivotPoint IsNot Nothing

            If hasPivotPoint Then
                writer.Write(h.PivotPoint)
            End If

            writer.Write(h.Charges.Count)
            For Each myCharge In h.Charges
                ' Each charge is written as one string produced by
                ' `ChargeSerialization.Serialize`, matching the `ReadString` in the readers.
                writer.Write(ChargeSerialization.Serialize(myCharge))
            Next

            If h.Charges.Count = 0 Then
                writer.Write(h.Load)
            End If

            writer.Write(h.DrillingParameters IsNot Nothing)
            If h.DrillingParameters IsNot Nothing Then
                h.DrillingParameters.writeToStream(outputStream, saveAsReleaseVersion)
            End If
        End Sub

        ''' <summary>
        ''' Version 5 is the version 4 body followed by one optional `LoadingParameters` block, so
        ''' the v4 reader is reused and the extra block is read after it.
        ''' </summary>
        Public Function Read_v5(ByVal inputStream As Stream) As Hole
            Dim h = Read_v4(inputStream)

            'In version 5, LoadingParameters was added.
            Dim reader = New BinaryReader(inputStream)

            Dim loadingParams As LoadingParameters = Nothing
            ' A Boolean presence flag comes before the loading parameters, as with the other
            ' optional parts.
            If reader.ReadBoolean() Then loadingParams = New LoadingParameters(inputStream)

            h.LoadingParameters = loadingParams

            Return h
        End Function

        ''' <summary>
        ''' Writes the version 4 body under prefix 5, then the loading parameters last so `Read_v5`
        ''' can read them after `Read_v4` returns.
        ''' </summary>
        Public Sub Write_v5(ByVal h As Hole, ByVal outputStream As Stream,
                            ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Const version = 5

            Dim writer = New BinaryWriter(outputStream)
            writer.Write(version)
            writer.Write(h.Planned IsNot Nothing)
            If h.Planned IsNot Nothing Then
                h.Planned.Write(outputStream, saveAsReleaseVersion)
            End If

            writer.Write(h.Surveyed IsNot Nothing)
            Dim hasSurvey = h.Surveyed IsNot Nothing

            If hasSurvey Then
                h.Surveyed.Write(outputStream, saveAsReleaseVersion)
            End If

            Dim hasBeenSurveyed = h.IsSurveyed

            If hasBeenSurveyed Then
                ' Same lock code as earlier versions: 4 for surveyed, otherwise 2 or 1.
                writer.Write(4)
            Else
                writer.Write(If(h.ManuallyLocked, 2, 1))
            End If

            writer.Write(h.PivotPoint IsNot Nothing)
            Dim hasPivotPoint = h.PivotPoint IsNot Nothing

            If hasPivotPoint Then
                writer.Write(h.PivotPoint)
            End If

            writer.Write(h.Charges.Count)
            For Each myCharge In h.Charges
                writer.Write(ChargeSerialization.Serialize(myCharge))
            Next

            If h.Charges.Count = 0 Then
                writer.Write(h.Load)
            End If

            writer.Write(h.DrillingParameters IsNot Nothing)
            If h.DrillingParameters IsNot Nothing Then
                h.DrillingParameters.writeToStream(outputStream, saveAsReleaseVersion)
            End If

            ' Written after the drilling parameters because `Read_v5` reads it only once the
            ' version 4 body is done.
            writer.Write(h.LoadingParameters IsNot Nothing)
            If h.LoadingParameters IsNot Nothing Then
                h.LoadingParameters.writeToStream(outputStream, saveAsReleaseVersion)
            End If
        End Sub

        ''' <summary>
        ''' Version 6 stores the manual lock as a Boolean instead of an integer code and has no
        ''' loading parameters block, so this reader never sets `LoadingParameters`.
        ''' </summary>
        Public Function Read_v6(ByVal inputStream As Stream) As Hole
            Dim reader = New BinaryReader(inputStream)
            Dim planned, surveyed As HoleLine
            Dim drillingParams As DrillingParameters

            planned = Nothing
            surveyed = Nothing
            drillingParams = Nothing

            If reader.ReadBoolean() Then
                planned = New HoleLine(inputStream)
            End If
            If reader.ReadBoolean() Then
                surveyed = New HoleLine(inputStream)
            End If

            ' The lock flag is read as the constructor argument, after both optional lines,
            ' matching where `Write_v6` puts it.
            Dim h = New Hole(planned, surveyed, reader.ReadBoolean())

            If reader.ReadBoolean() Then
                h.PivotPoint = reader.ReadPoint3()
            End If

            Dim numberOfCharges = reader.ReadInt32()
            For j As Integer = 0 To numberOfCharges - 1
                Dim myCharge = ChargeSerialization.Deserialize(reader.ReadString())
                h.addCharge(myCharge)
            Next

            ' Load is present only when the hole has no charges.
            If numberOfCharges = 0 Then h.Load = reader.ReadBoolean()

            If reader.ReadBoolean() Then
                drillingParams = New DrillingParameters(inputStream)
            End If
            h.DrillingParameters = drillingParams

            Return h
        End Function

        ''' <summary>
        ''' Writes the version 6 layout read by `Read_v6`; the hole's loading parameters are not
        ''' included.
        ''' </summary>
        Public Sub Write_v6(ByVal h As Hole, ByVal outputStream As Stream,
                            ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Const version = 6

            Dim writer = New BinaryWriter(outputStream)
            writer.Write(version)
            writer.Write(h.Planned IsNot Nothing)

            If h.Planned IsNot Nothing Then h.Planned.Write(outputStream, saveAsReleaseVersion)
            writer.Write(h.Surveyed IsNot Nothing)

            Dim hasSurvey = h.Surveyed IsNot Nothing

            If hasSurvey Then h.Surveyed.Write(outputStream, saveAsReleaseVersion)

            ' The lock state is written as a Boolean, so a surveyed and locked hole keeps its lock
            ' in this version.
            writer.Write(h.ManuallyLocked)
            writer.Write(h.PivotPoint IsNot Nothing)
            If h.PivotPoint IsNot Nothing Then
                writer.Write(h.PivotPoint)
            End If

            writer.Write(h.Charges.Count)
            For Each myCharge In h.Charges
                writer.Write(ChargeSerialization.Serialize(myCharge))
            Next

            Dim isLastChargeEmpty = (h.Charges.Count = 0)

            If isLastChargeEmpty Then writer.Write(h.Load)
            writer.Write(h.DrillingParameters IsNot Nothing)
            If h.DrillingParameters IsNot Nothing Then
                h.DrillingParameters.writeToStream(outputStream, saveAsReleaseVersion)
            End If
        End Sub

        ''' <summary>
        ''' Reads a list of holes from a pooled layout whose format version is given by the caller,
        ''' not read from the stream. Shared tables of explosives, primers and detonators come
        ''' first, then holes whose charges refer to those tables by byte index. Fields added in
        ''' later versions are read only when `version` is at least the version that added them.
        ''' </summary>
        Public Function ReadHolesFromStream(inputStream As Stream, version As Integer) As List(Of Hole)
            Dim holes As List(Of Hole)
            Dim reader As BinaryReader
            Dim explosives() As Explosive
            Dim primers() As Primer
            Dim detonators() As Detonator

            holes = New List(Of Hole)
            reader = New BinaryReader(inputStream)

            ' The explosive table has a one-byte count, so at most 255 entries; charges later
            ' refer to entries by byte index.
            Dim explosiveCount = reader.ReadByte()
            ReDim explosives(explosiveCount)
            For explosiveIndex = 0 To explosiveCount - 1
                explosives(explosiveIndex) = New Explosive(inputStream)
            Next

            ' Before version 8 there are no primer or detonator tables, and the arrays are left
            ' empty.
            ReDim primers(-1)
            If version >= 8 Then
                Dim primerCount As Byte = reader.ReadByte()
                ReDim primers(primerCount)
                For primerIndex As Integer = 0 To primerCount - 1
                    primers(primerIndex) = New Primer(inputStream)
                Next
            End If

            ReDim detonators(-1)
            If version >= 8 Then
                Dim detonatorCount As Byte = reader.ReadByte()
                ReDim detonators(detonatorCount)
                For detonatorIndex As Integer = 0 To detonatorCount - 1
                    detonators(detonatorIndex) = New Detonator(inputStream)
                Next
            End If

            ' The hole count is an unsigned 16-bit value; a count of 0 gives a last index of -1,
            ' so the loop below does not run.
            Dim lastHoleIndex = reader.ReadUInt16() - 1

            For counter = 0 To lastHoleIndex

                If version >= 8 Then
                    ' Version 8 added an Int32 per hole that is read only to advance the stream;
                    ' `WriteHolesToStream` writes 1 here.
                    Dim surveyedLineId As Integer = reader.ReadInt32()
                End If

                ' Visual Basic evaluates arguments left to right, so these nested reads take the
                ' optional id, collar, toe, size, breakthrough flag and comments in stream order.
                ' Reordering the arguments would change the layout.
                Dim myHole As Hole = HoleFactory.NewStraightHole(
                    If(reader.ReadBoolean(), reader.ReadString(), Nothing),
                    reader.ReadPoint3(),
                    reader.ReadPoint3(),
                    reader.ReadDouble(),
                    reader.ReadBoolean(),
                    If(version >= 5, reader.ReadString(), ""),
                    False)
                ' Every hole read through this path is marked as a slot hole.
                myHole.IsSlotHole = True
                Dim chargeCount = reader.ReadByte()

                For j As Integer = 0 To chargeCount - 1
                    ' Both positions are read left to right as start and end along the hole's
                    ' polyline, matching the two projections the writer emits.
                    Dim chargeSegment = myHole.Polyline.CloneSection(reader.ReadDouble(), reader.ReadDouble())
                    ' The byte is an index into the explosive table read above, followed by the
                    ' charge radius.
                    Dim myCharge = New Charge(chargeSegment, explosives(reader.ReadByte()), reader.ReadDouble())

                    ' Activation time is read and discarded; the writer stores NaN.
                    Dim timeActivated As Double = reader.ReadDouble()
                    ' `BlastId` came in version 2, `Sequence` in version 3 and `RelativeSequence`
                    ' in version 5; older streams leave these properties unset.
                    If version >= 2 Then myCharge.BlastId = reader.ReadInt32()
                    If version >= 3 Then myCharge.Sequence = reader.ReadInt32()
                    If version >= 5 Then myCharge.RelativeSequence = reader.ReadInt32()

                    Dim pointCount = reader.ReadByte()

                    For pointIndex = 0 To pointCount - 1
                        Dim relativeHorizontalPosition As Double = reader.ReadDouble()
                        Dim primeTime = reader.ReadDouble()
                        ' Before version 8 each priming point gets a new default primer and
                        ' detonator with one of each; from version 8 they come from the tables
                        ' with stored counts.
                        Dim pointPrimer As Primer = New Primer
                        Dim pointDetonator As Detonator = New Detonator
                        Dim primersInPrimingPoint As Integer = 1
                        Dim detonatorsInPrimingPoint As Integer = 1

                        If version >= 8 Then
                            pointPrimer = primers(reader.ReadByte())
                            pointDetonator = detonators(reader.ReadByte())
                            primersInPrimingPoint = reader.ReadInt32()
                            detonatorsInPrimingPoint = reader.ReadInt32()
                        End If

                        Dim primingPoint = PrimingPointFactory.CreateWithDelay(
                                        relativeHorizontalPosition,
                                        primeTime,
                                        myCharge,
                                        pointPrimer,
                                        pointDetonator,
                                        primersInPrimingPoint, detonatorsInPrimingPoint)

                        myCharge.primingPoints.Add(primingPoint)
                    Next

                    myHole.addCharge(myCharge)

                Next

                ' The Load flag exists only from version 4 and only for holes with no charges.
                If version >= 4 Then If chargeCount = 0 Then myHole.Load = reader.ReadBoolean()
                holes.Add(myHole)
            Next

            Return holes
        End Function

        ''' <summary>
        ''' Writes the pooled layout that `ReadHolesFromStream` reads when given version 8 or
        ''' higher; no format version is written, so the caller must supply it on reading.
        ''' </summary>
        Public Sub WriteHolesToStream(holes As IEnumerable(Of Hole), outputStream As Stream,
                                      ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Dim writer As BinaryWriter
            ' Each table pairs a list that keeps first-seen order, which sets the written order,
            ' with a dictionary that gives each distinct item its byte index.
            Dim explosiveIndices As New Dictionary(Of Explosive, Byte)
            Dim explosiveCount = CByte(0)
            Dim explosives As New List(Of Explosive)
            Dim primerIndices As New Dictionary(Of Primer, Byte)
            Dim primerCount = CByte(0)
            Dim primers As New List(Of Primer)
            Dim detonatorIndices As New Dictionary(Of Detonator, Byte)
            Dim detonatorCount = CByte(0)
            Dim detonators As New List(Of Detonator)
            Dim num1, num2 As Integer

            writer = New BinaryWriter(outputStream)

            '   Collect explosives carried by holes
            For Each currentHole In holes
                For Each currentCharge In currentHole.Charges
                    ' Dictionary keys cannot be Nothing, so every charge must have an `Explosive`
                    ' and every priming point a `Primer` and a `Detonator`, or this collection
                    ' step throws.
                    If Not explosiveIndices.ContainsKey(currentCharge.Explosive) Then
                        explosiveIndices.Add(currentCharge.Explosive, explosiveCount)
                        explosives.Add(currentCharge.Explosive)
                        explosiveCount += CByte(1)
                    End If
                    For Each chargePoint In currentCharge.primingPoints
                        If Not primerIndices.ContainsKey(chargePoint.Primer) Then
                            primerIndices.Add(chargePoint.Primer, primerCount)
                            primers.Add(chargePoint.Primer)
                            primerCount += CByte(1)
                        End If
                        If Not detonatorIndices.ContainsKey(chargePoint.Detonator) Then
                            detonatorIndices.Add(chargePoint.Detonator, detonatorCount)
                            detonators.Add(chargePoint.Detonator)
                            detonatorCount += CByte(1)
                        End If
                    Next
                Next
            Next

            num1 = explosives.Count
            ' Table sizes are written as single bytes, so each table is limited to 255 distinct
            ' items.
            writer.Write(CByte(num1))
            ' Flushing before the items write to the stream directly keeps the count ahead of the
            ' items in the output.
            writer.Flush()
            For Each product In explosives
                product.Write(outputStream, saveAsReleaseVersion)
            Next
            num2 = primers.Count
            writer.Write(CByte(num2))
            writer.Flush()
            For Each primer1 In primers
                primer1.Write(outputStream, saveAsReleaseVersion)
            Next
            writer.Write(CByte(detonators.Count))
            writer.Flush()
            For Each detonator1 In detonators
                detonator1.Write(outputStream, saveAsReleaseVersion)
            Next

            ' The hole count is written as an unsigned 16-bit value, so at most 65535 holes.
            writer.Write(CUShort(holes.Count()))
            For Each hole1 In holes
                ' Fills the per-hole Int32 slot that the reader reads and discards from version 8.
                writer.Write(1)
                writer.Write(hole1.Id IsNot Nothing)
                If hole1.Id IsNot Nothing Then
                    writer.Write(hole1.Id)
                End If
                writer.Write(hole1.Collar)
                writer.Write(hole1.Toe)
                writer.Write(hole1.Radius)
                writer.Write(hole1.Breakthrough)
                writer.Write(hole1.Comments)
                writer.Write(CByte(hole1.Charges.Count))
                For Each currentCharge In hole1.Charges
                    ' Charge ends are stored as projection components along the hole rather than
                    ' as points, and the reader passes them to `CloneSection` to rebuild the
                    ' segment.
                    writer.Write(hole1.getProjectionComponent(currentCharge.collar))
                    writer.Write(hole1.getProjectionComponent(currentCharge.toe))
                    writer.Write(explosiveIndices(currentCharge.Explosive))
                    writer.Write(currentCharge.Radius)
                    ' NaN fills the activation time slot the reader discards.
                    writer.Write(Double.NaN)
                    writer.Write(currentCharge.BlastId)
                    writer.Write(currentCharge.Sequence)
                    writer.Write(currentCharge.RelativeSequence)
                    ' Charge and priming-point counts are single bytes, so each hole holds at most
                    ' 255 charges and each charge at most 255 points.
                    writer.Write(CByte(currentCharge.primingPoints.Count))
                    For Each chargePoint In currentCharge.primingPoints
                        writer.Write(chargePoint.relativePosition)
                        writer.Write(chargePoint.PrimeTime)
                        writer.Write(primerIndices(chargePoint.Primer))
                        writer.Write(detonatorIndices(chargePoint.Detonator))
                        writer.Write(chargePoint.NumberOfPrimers)
                        writer.Write(chargePoint.NumberOfDetonators)
                    Next
                Next
                ' Load is written only for holes without charges, matching the reader's check from
                ' version 4.
                If hole1.Charges.Count = 0 Then
                    writer.Write(hole1.Load)
                End If
            Next
        End Sub

    End Module
End Namespace
