' Converts a Slot to and from a binary record that starts with a version number. Write emits
' version 11, then the coordinate frame, boundary points, holes, decks, pivot points, the index
' and two integer maps keyed by hole. Read branches on the stored version: 8 or lower goes to the
' legacy reader, above 12 yields Nothing, and anything else goes to ReadCurrent plus whichever map
' sections that version carries. Decks and maps refer to holes by their position in s.Holes, so
' holes must be read before them and written in list order.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Drawing
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Serialization

Namespace Common.Core
Public Module SlotSerialization
   ''' <summary>
   ''' Write stores this as the first Int32. Read also passes it to VersionHelpers.CheckVersion with
   ''' the stored number before branching.
   ''' </summary>
   Private Const kCurrentVersion As Integer = 11

   Public Function Read(inputStream As Stream) As Slot
      Dim br As New BinaryReader(inputStream)
      Dim firstInt As Integer = br.ReadInt32()
      VersionHelpers.CheckVersion(kCurrentVersion, firstInt, "1.2.0.0")

      ' Every version from 8 down is read with 8 as the save version, so the hole reader sees 8
      ' whichever older number was stored.
      If firstInt <= 8 Then
         Return ReadLegacy(inputStream, 8)
      End If

      If firstInt > 12 Then
         Return Nothing
      End If

      ' Versions 9 to 12 share ReadCurrent, and extra sections follow it. For example, a stored 10
      ' reads only the sequence map, while a stored 11 reads both maps.
      Dim result As Slot = ReadCurrent(inputStream, firstInt)

      If firstInt >= 10 Then
         ReadVersion10(result, inputStream)
      End If
      If firstInt = 11 Then
         ReadVersion11(result, inputStream)
      End If
      Return result
   End Function

   Private Function ReadLegacy(inputStream As Stream, saveFileVersion As Integer) As Slot
      Dim br As New BinaryReader(inputStream)
      Dim label As String = br.ReadString()
      ' Reads the origin, then the U and V vectors, as three doubles each, in the order Write
      ' emits them.
      Dim coordinates As New CoordinatePlane3(New Point3(br.ReadDouble(), br.ReadDouble(), br.ReadDouble()), New Vector3(br.ReadDouble(), br.ReadDouble(), br.ReadDouble()), New Vector3(br.ReadDouble(), br.ReadDouble(), br.ReadDouble()))
      Dim result As New Slot(coordinates, label)

      Dim pointCount As Integer = br.ReadInt32()
      ' A count of zero leaves Boundary unset, which matches Write storing 0 for a missing
      ' boundary.
      If pointCount > 0 Then
         Dim plotData As New List(Of PointF)()
         For pointIndex As Integer = 1 To pointCount
            plotData.Add(br.ReadPointF())
         Next
         result.Boundary = New PathF(plotData)
      End If

      ' Legacy holes come from HoleSerialization with the version number. ReadCurrent instead
      ' reads a count and then reads each hole through HoleFactory.
      Dim holes As List(Of Hole) = HoleSerialization.ReadHolesFromStream(inputStream, saveFileVersion)
      result.Holes.AddRange(holes)

      Dim deckCount As Integer = br.ReadInt32()
      For deckIndex As Integer = 1 To deckCount
         Dim newDeck As New SlotDeck(br.ReadDouble(), br.ReadDouble(), result)
         Dim chargeCount As Integer = br.ReadInt32()
         For chargeIndex As Integer = 1 To chargeCount
            ' Charges are not stored twice. Each deck entry is a hole index and a charge index
            ' inside that hole, resolved against the holes just loaded, so the holes must come
            ' before the decks.
            Dim c As Charge = result.Holes(br.ReadInt32()).Charges(br.ReadInt32())
            newDeck.Charges.Add(c)
         Next
         result.Decks.Add(newDeck)
      Next

      Dim pivotCount As Integer = br.ReadInt32()
      For pivotIndex As Integer = 1 To pivotCount
         result.PivotPoints.Add(br.ReadPoint3())
      Next

      result.Index = br.ReadInt32()
      Return result
   End Function

   Private Function ReadCurrent(inputStream As Stream, saveFileVersion As Integer) As Slot
      Dim br As New BinaryReader(inputStream)
      Dim label As String = br.ReadString()
      Dim origin As Point3 = br.ReadPoint3()
      Dim uVector As Vector3 = br.ReadVector3()
      Dim vVector As Vector3 = br.ReadVector3()
      Dim coordinates As New CoordinatePlane3(origin, uVector, vVector)
      Dim result As New Slot(coordinates, label)

      Dim pointCount As Integer = br.ReadInt32()
      If pointCount > 0 Then
         Dim plotData As New List(Of PointF)()
         For pointIndex As Integer = 1 To pointCount
            plotData.Add(br.ReadPointF())
         Next
         result.Boundary = New PathF(plotData)
      End If

      Dim holeCount As Integer = br.ReadInt32()
      For holeIndex As Integer = 1 To holeCount
         Dim newHole As Hole = HoleFactory.FromBinaryStream(inputStream)
         ' Each hole read here is flagged as a slot hole before it is added to the slot.
         newHole.IsSlotHole = True
         result.Holes.Add(newHole)
      Next

      Dim deckCount As Integer = br.ReadInt32()
      For deckIndex As Integer = 1 To deckCount
         Dim collarParameter As Double = br.ReadDouble()
         Dim toeParameter As Double = br.ReadDouble()
         Dim newDeck As New SlotDeck(collarParameter, toeParameter, result)
         Dim chargeCount As Integer = br.ReadInt32()
         For chargeIndex As Integer = 1 To chargeCount
            Dim chargeHoleIndex As Integer = br.ReadInt32()
            Dim holeChargeIndex As Integer = br.ReadInt32()
            Dim c As Charge = result.Holes(chargeHoleIndex).Charges(holeChargeIndex)
            newDeck.Charges.Add(c)
         Next
         result.Decks.Add(newDeck)
      Next

      Dim pivotCount As Integer = br.ReadInt32()
      For pivotIndex As Integer = 1 To pivotCount
         result.PivotPoints.Add(br.ReadPoint3())
      Next

      result.Index = br.ReadInt32()
      Return result
   End Function

   ''' <summary>
   ''' Reads count pairs of hole position and value into SequenceMapping. A pair whose position is
   ''' not below Holes.Count is still consumed but not added, which keeps the stream aligned. For
   ''' example, with 3 holes the pair (5, 2) is read and dropped.
   ''' </summary>
   Private Sub ReadVersion10(ByRef slot As Slot, inputStream As Stream)
      Dim br As New BinaryReader(inputStream)
      Dim count As Integer = br.ReadInt32()
      For i As Integer = 0 To count - 1
         Dim holeIndex As Integer = br.ReadInt32()
         Dim value As Integer = br.ReadInt32()
         If holeIndex < slot.Holes.Count Then
            slot.SequenceMapping.Add(slot.Holes(holeIndex), value)
         End If
      Next
   End Sub

   ''' <summary>
   ''' Uses the same layout as ReadVersion10 but fills SlotPatternHoleIndexMapping.
   ''' </summary>
   Private Sub ReadVersion11(ByRef slot As Slot, inputStream As Stream)
      Dim br As New BinaryReader(inputStream)
      Dim count As Integer = br.ReadInt32()
      For i As Integer = 0 To count - 1
         Dim slotPatternIndex As Integer = br.ReadInt32()
         Dim value As Integer = br.ReadInt32()
         If slotPatternIndex < slot.Holes.Count Then
            slot.SlotPatternHoleIndexMapping.Add(slot.Holes(slotPatternIndex), value)
         End If
      Next
   End Sub

   Public Sub Write(s As Slot, outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)
      Dim bw As New BinaryWriter(outputStream)
      bw.Write(kCurrentVersion)
      bw.Write(s.Id)
      bw.Write(s.Coordinates.Origin)
      bw.Write(s.Coordinates.UVector)
      bw.Write(s.Coordinates.VVector)

      If s.Boundary Is Nothing Then
         bw.Write(0)
      Else
         bw.Write(s.Boundary.Points.Count())
         For Each p As PointF In s.Boundary.Points
            bw.Write(p)
         Next
      End If

      bw.Write(s.Holes.Count)
      For Each slotHole As Hole In s.Holes
         HoleSerialization.Write(slotHole, outputStream, saveAsReleaseVersion)
      Next

      bw.Write(s.Decks.Count)
      For Each deck As SlotDeck In s.Decks
         bw.Write(deck.CollarParameter)
         bw.Write(deck.ToeParameter)
         bw.Write(deck.Charges.Count)
         For Each deckCharge As Charge In deck.Charges
            ' Stores the charge as its hole's position in s.Holes and its own position in that
            ' hole's Charges. ReadCurrent turns the pair back into the same Charge object.
            bw.Write(s.Holes.IndexOf(deckCharge.Hole))
            bw.Write(deckCharge.Hole.Charges.IndexOf(deckCharge))
         Next
      Next

      bw.Write(s.PivotPoints.Count)
      For Each pivot As Point3 In s.PivotPoints
         bw.Write(pivot)
      Next

      bw.Write(s.Index)

      ' The count covers only keys still found in s.Holes, matching the pairs the loop below
      ' writes. Entries for holes that are no longer in the slot are left out.
      Dim count As Integer = s.SequenceMapping.Where(Function(e) s.Holes.IndexOf(e.Key) > -1).Count()
      bw.Write(count)
      For Each kvp As KeyValuePair(Of Hole, Integer) In s.SequenceMapping
         Dim holeIndex As Integer = s.Holes.IndexOf(kvp.Key)
         If holeIndex >= 0 Then
            bw.Write(holeIndex)
            bw.Write(kvp.Value)
         End If
      Next

      count = s.SlotPatternHoleIndexMapping.Where(Function(e) s.Holes.IndexOf(e.Key) > -1).Count()
      bw.Write(count)
      For Each kvp2 As KeyValuePair(Of Hole, Integer) In s.SlotPatternHoleIndexMapping
         Dim patternHoleIndex As Integer = s.Holes.IndexOf(kvp2.Key)
         If patternHoleIndex >= 0 Then
            bw.Write(patternHoleIndex)
            bw.Write(kvp2.Value)
         End If
      Next

      ' Flushes buffered bytes to the stream. The writer is not disposed, so outputStream stays
      ' open for the caller.
      bw.Flush()
   End Sub

End Module
End Namespace
