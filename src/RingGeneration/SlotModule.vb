' Places and charges blast slots in a ring. PlaceSlot builds a slot coordinate frame from the ring
' plane, the drill direction and a pivoting region, then drills the slot pattern's holes row by
' row through DrillSlotHoles or DrillSlotHolesToLength. SetupSlotDecks then splits the loadable
' span of the drilled holes into decks, and LoadSlotDecks cuts one charge per loaded hole per
' deck. The decks are shrunk to the charges' actual extent. Holes must be drilled before decks are
' set up, and decks must exist before loading. All three steps read slot.Holes and slot.Decks and
' share the drill module, ring generator and reference line set in the constructor.
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry

Namespace RingGeneration

Public Class SlotModule

    ''' <summary>
    ''' Backing field for DrillPlacementModule; it supplies each row's pivoting region when no
    ''' manual region is given, and the drill's MaximumHoleLength caps every hole.
    ''' </summary>
    Private fwf As DrillPlacementModule
    Public ReadOnly Property DrillPlacementModule As DrillPlacementModule
        Get
            Return fwf
        End Get
    End Property

    ''' <summary>
    ''' Backing field for RingGenerator; its DrillHole produces every slot hole.
    ''' </summary>
    Private fwg As RingGenerator
    Public ReadOnly Property RingGenerator As RingGenerator
        Get
            Return fwg
        End Get
    End Property

    ''' <summary>
    ''' Reference line; it may be Nothing, and then row pivots and the slot origin are not taken
    ''' from it.
    ''' </summary>
    Private fwh As PiecewiseLinearPath3

    ''' <summary>
    ''' The drill placement module sets up the drill for each slot row, the ring generator drills
    ''' the holes, and the reference line gives each row's first pivot where it crosses the row.
    ''' </summary>
    Public Sub New(drillPlacementModule As DrillPlacementModule, ringGenerator As RingGenerator, referenceLine As PiecewiseLinearPath3)
        fwf = drillPlacementModule
        fwg = ringGenerator
        fwh = referenceLine
    End Sub

    ''' <summary>
    ''' Works in the slot frame, where deck parameters are negated y coordinates, as set by
    ''' SetupSlotDecks. Returns without change when the slot or the explosive is missing.
    ''' </summary>
    Public Sub LoadSlotDecks(slot As Slot, parameters As SlotParameters)
        If slot Is Nothing OrElse parameters.Explosive Is Nothing Then
            Return
        End If

        ' The inverse maps slot-frame points back to world space so that deck ends can be
        ' projected onto each hole.
        Dim inverseTransform As Double(,) = slot.Coordinates.getInverseXZTransform()

        For Each deck In slot.Decks
            Dim decksCharges = deck.Charges

            For Each hole In slot.Holes
                ' Old charges are removed from the holes before the deck list is cleared, so they
                ' are still listed when matched.
                hole.Charges.RemoveAll(Function(c) decksCharges.Contains(c))
            Next
            deck.Charges.Clear()

            ' The collar parameter gives the far (collar-side) end and the toe parameter the near
            ' end; negating undoes the negated y used for deck bounds.
            Dim farEndSlotDeck = New Point3(0, -deck.CollarParameter, 0).transform(inverseTransform)
            Dim nearEndSlotDeck = New Point3(0, -deck.ToeParameter, 0).transform(inverseTransform)

            ' The infinities mean no charge has been placed yet; if none is placed, the deck
            ' bounds are left unchanged.
            Dim nearExclusionBoundaryParameter As Double = Double.NegativeInfinity
            Dim farExclusionBoundaryParameter As Double = Double.PositiveInfinity

            For h = 0 To slot.Holes.Count - 1 Step 1
                Dim hole = slot.Holes(h)
                If Not hole.Load Then
                    Continue For
                End If

                Dim farEndHole = hole.getProjectionComponent(farEndSlotDeck)
                ' Keeps the charge clear of the collar: a projection of 0.8 with MinCollarLength
                ' 1.5 starts the charge at 1.5.
                farEndHole = Math.Max(parameters.MinCollarLength, farEndHole)

                Dim nearEndHole = hole.getProjectionComponent(nearEndSlotDeck)
                ' Breakthrough holes keep a plug at the toe: with length 20, PlugDistance 0.5 and
                ' a projection of 22, the charge ends at 19.5.
                nearEndHole = Math.Min(hole.Length - If(hole.Breakthrough, parameters.PlugDistance, 0), nearEndHole)

                ' Charges shorter than MinChargeLength are dropped; the example span of 1.5 to
                ' 19.5 gives 18 and is kept.
                If nearEndHole - farEndHole >= parameters.MinChargeLength Then
                    Dim charge_nearEnd = hole.getProjectionPoint(nearEndHole)
                    Dim charge_farEnd = hole.getProjectionPoint(farEndHole)

                    ' The deck is reset to the span the charges actually cover: the toe bound
                    ' becomes the largest charge near end and the collar bound the smallest far
                    ' end, both in the same negated-distance convention.
                    nearExclusionBoundaryParameter = Math.Max(-slot.Coordinates.signedDistanceTo(charge_nearEnd), nearExclusionBoundaryParameter)
                    farExclusionBoundaryParameter = Math.Min(-slot.Coordinates.signedDistanceTo(charge_farEnd), farExclusionBoundaryParameter)

                    ' The charge follows the hole's polyline between the two distances along it,
                    ' so bent holes keep their shape.
                    Dim nextChargePath = hole.Polyline.CloneSection(farEndHole, nearEndHole)

                    Dim nextCharge = New Charge(nextChargePath, parameters.Explosive, hole.Radius)
                    ' A value of -1 means the hole has no place in the pattern sequence, and the
                    ' charge keeps its default sequence.
                    Dim sequence As Integer = slot.GetPatternHoleSequence(hole, parameters.SlotPattern)
                    If sequence > -1 Then
                        nextCharge.Sequence = sequence
                        nextCharge.RelativeSequence = sequence
                    End If

                    hole.addCharge(nextCharge)
                    deck.Charges.Add(nextCharge)
                End If
            Next

            If Not Double.IsInfinity(nearExclusionBoundaryParameter) Then
                deck.ToeParameter = nearExclusionBoundaryParameter
            End If

            If Not Double.IsInfinity(farExclusionBoundaryParameter) Then
                deck.CollarParameter = farExclusionBoundaryParameter
            End If
        Next

        ' Raised once, after every deck has been reloaded.
        slot.OnSlotReloaded()
    End Sub

    ''' <summary>
    ''' Charges and decks are cleared before the explosive check, so a missing explosive leaves the
    ''' slot with no decks. A pattern with no loaded hole does the same.
    ''' </summary>
    Public Sub SetupSlotDecks(slot As Slot, parameters As SlotParameters)
        If slot Is Nothing Then
            Return
        End If

        For Each hole In slot.Holes
            hole.Charges.Clear()
        Next
        slot.Decks.Clear()

        If parameters.Explosive Is Nothing Then
            Return
        End If

        If (From hole In parameters.SlotPattern.Holes Where hole.Loaded).Count = 0 Then
            Return
        End If

        ' Forward transform into the slot frame; negating y gives the deck parameter convention
        ' read by LoadSlotDecks.
        Dim transform As Double(,) = slot.Coordinates.getXZTransform()

        Dim deckStartBoundary As Double = Double.PositiveInfinity
        Dim deckEndBoundary As Double = Double.NegativeInfinity

        For Each hole In slot.Holes
            If Not hole.Load Then
                Continue For
            End If

            ' The deck span runs from the smallest collar parameter plus MinCollarLength to the
            ' largest toe parameter less the plug. If no slot hole is loaded, both stay infinite.
            deckStartBoundary = Math.Min(deckStartBoundary, -hole.Collar.transform(transform).y + parameters.MinCollarLength)
            deckEndBoundary = Math.Max(deckEndBoundary, -hole.Toe.transform(transform).y - If(hole.Breakthrough, parameters.PlugDistance, 0))
        Next

        If parameters.AddInertDecks Then
            'Determine number of deck required, and split explosive decks
            Dim deckCount As Integer = 0, deckLength As Double = 0
            ' Adds decks until each is shorter than MaximumChargeLength, with the inert gaps taken
            ' out of the span first. For a span of 30, inert length 2 and maximum 12: one deck
            ' gives 30, two give 14, three give (30-4)/3 = 8.67, so three decks are made.
            Do
                deckCount += 1
                deckLength = (deckEndBoundary - deckStartBoundary - (deckCount - 1) * parameters.MinimumInertDeckLength) / deckCount

            Loop While deckLength >= parameters.MaximumChargeLength

            slot.Decks.Clear()
            'Create first explosive deck at the start boundary, others follow on...
            For i = 0 To deckCount - 1
                ' The i-th deck starts one deck length plus one inert gap after the previous one,
                ' e.g. 1.5, 12.17 and 22.83. Inserting at 0 leaves the list ordered from the last
                ' deck to the first.
                Dim currDeckStartBoundary = deckStartBoundary + i * (deckLength + parameters.MinimumInertDeckLength)
                slot.Decks.Insert(0, New SlotDeck(currDeckStartBoundary, currDeckStartBoundary + deckLength, slot))
            Next
        Else
            ' Without inert decks, one deck covers the whole loadable span.
            slot.Decks.Add(New SlotDeck(deckStartBoundary, deckEndBoundary, slot))
        End If
    End Sub

    ''' <summary>
    ''' With UseMaximumLength set, the work passes to DrillSlotHolesToLength, and the placement flag
    ''' becomes its unconstrainedDrag. Otherwise each pattern row gets its own pivoting region and
    ''' each pattern hole is drilled from the pivot nearest its ray.
    ''' </summary>
    Public Function DrillSlotHoles(slot As Slot, parameters As SlotParameters, azimuth As Double,
                                   manualPivotingRegion As PivotingRegion2, useManualPivotRegionAsDrift As Boolean, ignore_drill_region_for_slot_placement As Boolean) _
                                    As Boolean

        If slot Is Nothing Then
            Return False
        End If

        If parameters.UseMaximumLength Then
            Return DrillSlotHolesToLength(slot, parameters.MaximumLength, parameters, azimuth, manualPivotingRegion, useManualPivotRegionAsDrift, ignore_drill_region_for_slot_placement)
        End If

        Dim holes As New List(Of Hole)
        slot.clearHolesAndPivots()
        Dim slotRows As List(Of SlotPattern.SlotRow) = parameters.SlotPattern.getRows()

        For Each slotRow In slotRows
            ' The row plane sits slotRow.Y along the slot's v axis, facing back along -v.
            Dim slotRowPlane As Plane3 = New Plane3(slot.Coordinates.origin + slotRow.Y * slot.Coordinates.vVector, -1 * slot.Coordinates.vVector)
            ' The first pivot is where the reference line crosses this row, or Nothing without a
            ' reference line.
            Dim firstHolePivot As Point3 = fwh?.intersectionPoint(slotRowPlane)
            Dim driftBoundaryPlacementBoundary As IEnumerable(Of LineSegment) = Nothing
            Dim pivotingRegion As PivotingRegion2 = Nothing
            If manualPivotingRegion IsNot Nothing Then
                Dim extremePoints As Tuple(Of Point3, Point3) = manualPivotingRegion.FindExtremePoints(Vector3.Up)
                ' The manual region is moved along v by the signed distance of its vertical
                ' extremes' midpoint from the row plane, so one region serves every row.
                Dim translation As Double = slotRowPlane.signedDistanceTo(Point3.midpoint(extremePoints.Item1, extremePoints.Item2))
                pivotingRegion = manualPivotingRegion.Translate(translation * slot.Coordinates.vVector)
                If useManualPivotRegionAsDrift Then
                    ' Only when the manual region is used as a drift do its placement-boundary
                    ' segments constrain DrillHole.
                    driftBoundaryPlacementBoundary = pivotingRegion.PlacementBoundary(slotRowPlane).GetSegments
                End If
            Else
                pivotingRegion = fwf.SetupDrill(slotRowPlane, 0, 0, firstHolePivot, azimuth, False)
            End If
            ' Pivots are always searched at constant elevation, whichever way the region was
            ' obtained.
            If pivotingRegion.PivotRegionType <> PivotingRegion2.TypeOfPivotRegion.ConstantElevation Then
                pivotingRegion.PivotRegionType = PivotingRegion2.TypeOfPivotRegion.ConstantElevation
            End If

            For Each hole In slotRow.Holes
                ' The ray starts at the pattern hole's (X, Y) position in the slot frame and
                ' points along the reversed slot normal.
                Dim toeRayAlongAxis As Line = New Line(slot.Coordinates.origin + slotRow.Y * slot.Coordinates.vVector + hole.X * slot.Coordinates.uVector, -1 * slot.Coordinates.normal)
                Dim pivotPoint As Point3 = pivotingRegion.FindNearestPivot(toeRayAlongAxis)
                ' A pivot more than 0.001 off the ray is either replaced by the ray start, or the
                ' hole is skipped; in both cases ErrorData is overwritten, so only the last
                ' message remains.
                If Line.getDistance(pivotPoint, toeRayAlongAxis) > 0.001 Then
                    If ignore_drill_region_for_slot_placement Then
                        pivotPoint = toeRayAlongAxis.Point
                        slot.ErrorData = My.Resources.str_Some_of_the_slot_holes_cannot_be
                    Else
                        slot.ErrorData = My.Resources.str_Holes_in_the_slot_may_be_missing
                        Continue For
                    End If
                End If
                ' UseMaximumLength is always false on this path, so the limit is the drill's
                ' MaximumHoleLength.
                Dim remainingDrillLength As Double = Math.Min(fwf.Drill.MaximumHoleLength, If(parameters.UseMaximumLength, parameters.MaximumLength, Double.PositiveInfinity))
                Dim newDrillVector = New Line(pivotPoint, toeRayAlongAxis.Direction)

                Dim drilledHole As Hole = fwg.DrillHole(newDrillVector, hole.Radius, slotRowPlane, remainingDrillLength, parameters.IgnoreContacts, parameters.ExtendToBreakthrough, parameters.OffsetToContact, parameters.UseTrueOffset, driftBoundaryPlacementBoundary)
                ' A failed drill returns False before any hole reaches slot.Holes, although pivots
                ' of earlier holes are already in PivotPoints.
                If drilledHole Is Nothing Then
                    Return False
                End If

                drilledHole.Id = hole.ID
                drilledHole.Ring = slot.Ring
                drilledHole.Load = hole.Loaded
                drilledHole.IsSlotHole = True
                ' The pattern hole kept in Tag links the drilled hole back to its pattern index
                ' below.
                drilledHole.Tag = hole

                holes.Add(drilledHole)
                slot.PivotPoints.Add(pivotPoint)
            Next
        Next

        slot.Holes.AddRange(holes)

        'Linking of slot pattern and hole index
        If slot.SequenceMapping.Count > 0 Then
            slot.SequenceMapping.Clear()
        End If

        For Each hole In slot.Holes
            ' IndexOf gives -1 when the tagged hole is not in the pattern; such holes get no
            ' mapping entry.
            Dim cindex As Integer = parameters.SlotPattern.Holes.IndexOf(DirectCast(hole.Tag, SlotPatternHole))
            Dim IsCIndex As Boolean = cindex > -1

            If IsCIndex Then

                If slot.SlotPatternHoleIndexMapping.ContainsKey(hole) Then
                    ' Existing entries are overwritten, so re-drilling keeps one index per hole.
                    slot.SlotPatternHoleIndexMapping(hole) = cindex
                Else
                    slot.SlotPatternHoleIndexMapping.Add(hole, cindex)
                End If
            End If
        Next


        Return True

    End Function
    ''' <summary>
    ''' Like DrillSlotHoles, but every hole is cut to a set length. Holes off their pivot are still
    ''' drilled, contacts and offsets are ignored, and results are stored by pattern index. Tag and
    ''' the index mapping are not set here.
    ''' </summary>
    Public Function DrillSlotHolesToLength(slot As Slot, lengthTo As Double, parameters As SlotParameters, azimuth As Double,
                                   manualPivotingRegion As PivotingRegion2, useManualPivotRegionAsDrift As Boolean, unconstrainedDrag As Boolean) _
                                                As Boolean

        If slot Is Nothing Then
            Return False
        End If

        Dim holes As Hole() = New Hole(parameters.SlotPattern.Holes.Count - 1) {}
        slot.clearHolesAndPivots()
        Dim slotRows As List(Of SlotPattern.SlotRow) = parameters.SlotPattern.getRows()

        For Each slotRow In slotRows
            Dim slotRowPlane As Plane3 = New Plane3(slot.Coordinates.origin + slotRow.Y * slot.Coordinates.vVector, -1 * slot.Coordinates.vVector)
            Dim firstHolePivot As Point3 = fwh?.intersectionPoint(slotRowPlane)
            Dim driftBoundaryPlacementBoundary As IEnumerable(Of LineSegment) = Nothing
            Dim pivotingRegion As PivotingRegion2 = Nothing
            If manualPivotingRegion IsNot Nothing Then
                Dim extremePoints As Tuple(Of Point3, Point3) = manualPivotingRegion.FindExtremePoints(Vector3.Up)
                Dim translation As Double = slotRowPlane.signedDistanceTo(Point3.midpoint(extremePoints.Item1, extremePoints.Item2))
                pivotingRegion = manualPivotingRegion.Translate(translation * slot.Coordinates.vVector)
                If useManualPivotRegionAsDrift Then
                    driftBoundaryPlacementBoundary = pivotingRegion.PlacementBoundary(slotRowPlane).GetSegments
                End If
            Else
                pivotingRegion = fwf.SetupDrill(slotRowPlane, 0, 0, firstHolePivot, azimuth, False)
            End If
            If pivotingRegion.PivotRegionType <> PivotingRegion2.TypeOfPivotRegion.ConstantElevation Then
                pivotingRegion.PivotRegionType = PivotingRegion2.TypeOfPivotRegion.ConstantElevation
            End If

            For Each hole In slotRow.Holes
                Dim toeRayAlongAxis As Line = New Line(slot.Coordinates.origin + slotRow.Y * slot.Coordinates.vVector + hole.X * slot.Coordinates.uVector, -1 * slot.Coordinates.normal)
                Dim pivotPoint As Point3 = pivotingRegion.FindNearestPivot(toeRayAlongAxis)
                If Line.getDistance(pivotPoint, toeRayAlongAxis) > 0.001 Then
                    If unconstrainedDrag Then
                        pivotPoint = toeRayAlongAxis.Point
                        slot.ErrorData = Resources.getExceptionString(4776)
                    Else
                        slot.ErrorData = My.Resources.str_Holes_in_the_slot_may_be_missing
                    End If
                End If
                Dim remainingDrillLength As Double = fwf.Drill.MaximumHoleLength
                If parameters.UseMaximumLength Then
                    remainingDrillLength = Math.Min(fwf.Drill.MaximumHoleLength, parameters.MaximumLength)
                End If

                ' The target is the smallest of lengthTo, the drill maximum and MaximumLength:
                ' with 25, 20 and 18 it is 18.
                Dim lengthToExact As Double = Math.Min(remainingDrillLength, lengthTo)

                Dim newDrillVector = New Line(pivotPoint, toeRayAlongAxis.Direction)

                'Extend to breakthrough = true, meaning it will always drill beyond the breakthrough, so we have
                'to interrupt the drilling at the length we really want in this case.
                Dim drilledHole As Hole = fwg.DrillHole(newDrillVector, hole.Radius, slotRowPlane, lengthToExact, True, parameters.ExtendToBreakthrough, 0, False, driftBoundaryPlacementBoundary)
                If drilledHole Is Nothing Then
                    Return False
                End If

                ' Lengths are compared to five decimals; a hole drilled to 19.2 against a target
                ' of 18 has its toe moved to the point 18 along its polyline.
                If Not Math.Round(drilledHole.Length, 5) = Math.Round(lengthToExact, 5) Then
                    drilledHole.Toe = drilledHole.Polyline.getProjectionPoint(lengthToExact)
                End If

                drilledHole.Id = hole.ID
                drilledHole.Ring = slot.Ring
                drilledHole.Load = hole.Loaded
                drilledHole.IsSlotHole = True

                ' Storing by pattern index keeps slot.Holes in pattern order rather than row
                ' order.
                holes(parameters.SlotPattern.Holes.IndexOf(hole)) = drilledHole
                slot.PivotPoints.Add(pivotPoint)
            Next
        Next

        slot.Holes.AddRange(holes)

        Return True

    End Function

    Public Function PlaceSlot(ringPlane As Plane3, drillDirection As Vector3, slotParameters As SlotParameters, azimuth As Double,
                              manualPivotingRegion As PivotingRegion2, useManualPivotRegionAsDrift As Boolean, ignore_drill_region_for_slot_placement As Boolean) As Slot
        If slotParameters Is Nothing Then
            Return Nothing
        End If

        ' slotPatternWidth holds the smallest X, so the actual width is the X span: X from -2 to 3
        ' gives 5.
        Dim slotPatternWidth As Double = Double.PositiveInfinity
        Dim slotPatternPositiveLimit As Double = Double.NegativeInfinity
        For Each hole In slotParameters.SlotPattern.Holes
            slotPatternWidth = Math.Min(slotPatternWidth, hole.X)
            slotPatternPositiveLimit = Math.Max(slotPatternPositiveLimit, hole.X)
        Next
        Dim slotPatternActualWidth As Double = slotPatternPositiveLimit - slotPatternWidth

        Dim pivotingRegion As PivotingRegion2 = manualPivotingRegion
        Dim firstHolePoint As Point3 = Nothing
        If fwh IsNot Nothing Then
            firstHolePoint = fwh.intersectionPoint(ringPlane)
        End If

        If pivotingRegion Is Nothing Then
            ' Without a manual region, the region is set up on the ring plane here; DrillSlotHoles
            ' still receives the manual argument and sets up its own region per row.
            pivotingRegion = fwf.SetupDrill(ringPlane, 0, 0, firstHolePoint, azimuth, False)
        End If

        Dim extremePoints As Tuple(Of Point3, Point3) = pivotingRegion.FindExtremePoints(drillDirection)
        Dim projection As Plane3 = New Plane3(extremePoints.Item1, drillDirection)
        ' The available width is measured across the drill direction: the second extreme is
        ' projected onto the plane through the first, normal to the drill direction.
        Dim calculatedSlotWidth As Double = Point3.distanceBetween(projection.project(extremePoints.Item2), extremePoints.Item1)
        ' The reference line's crossing anchors the slot; otherwise the midpoint of the extremes
        ' does.
        Dim origin As Point3 = If(firstHolePoint IsNot Nothing, firstHolePoint, Point3.midpoint(extremePoints.Item1, extremePoints.Item2))
        ' The slot's u axis is perpendicular to both the drill direction and the ring normal, and
        ' its second axis is the reversed ring normal, so row Y offsets move away from the ring
        ' plane.
        Dim uVector As Vector3 = drillDirection.crossProduct(-1 * ringPlane.normal)

        Dim slotPlane As CoordinatePlane3 = New CoordinatePlane3(origin, uVector, -1 * ringPlane.normal)
        Dim newSlot As Slot = New Slot(slotPlane, slotParameters.SlotPattern.ID)
        newSlot.Boundary = slotParameters.SlotPattern.Boundary

        ' A pattern wider than the region is flagged but still drilled.
        If calculatedSlotWidth < slotPatternActualWidth Then
            newSlot.ErrorData = My.Resources.str_Slot_Pattern_Too_Wide
        End If
        ' The Boolean result is not passed on; the slot is returned either way.
        DrillSlotHoles(newSlot, slotParameters, azimuth, manualPivotingRegion, useManualPivotRegionAsDrift, ignore_drill_region_for_slot_placement)

        Return newSlot

    End Function

End Class

End Namespace
