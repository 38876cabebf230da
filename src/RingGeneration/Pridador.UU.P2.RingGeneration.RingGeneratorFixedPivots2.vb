' Builds one drilling ring of holes from the fixed pivots of a pivoting region, as an override of
' RingGenerator. GenearateRing stores the request in instance fields, picks the pivot nearest the
' pivot centroid and orders all pivots by distance from it. It then hands off either to the slot
' path or to a path chosen by pivot count. Those paths sweep fans of holes by angle through
' GenerateFanSide, or place straight holes one spacing apart along the drill direction, and append
' to the shared _holes and _pivotPoints lists. Fan work runs on Task objects, but each caller
' blocks on the result before touching the shared lists, and every helper reads fields that
' GenearateRing must set first.
Imports System.Threading
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry

Namespace RingGeneration
''' <summary>
''' Ring generator that places holes only from the region's predefined fixed pivots; the helpers
''' read per-call state that each GenearateRing call overwrites.
''' </summary>
Public Class RingGeneratorFixedPivots2
    Inherits RingGenerator

    ''' <summary>
    ''' Extreme points of the pivoting region along the drill direction, refreshed on each
    ''' GenearateRing call.
    ''' </summary>
    Private _extremePoints As Tuple(Of Point3, Point3)
    ''' <summary>
    ''' Fixed pivots as supplied by the pivoting region; when Nothing or empty the ring is returned
    ''' with no holes.
    ''' </summary>
    Private _fixedPivots As List(Of Pivot)
    ''' <summary>
    ''' Pivot closest to the centroid of all fixed pivot local points; origin of the distance
    ''' sorting and of the split planes in the multi-pivot and slot paths.
    ''' </summary>
    Private _centralPivot As Pivot
    ''' <summary>
    ''' Copy of the fixed pivots in ascending local distance from _centralPivot, so it normally
    ''' starts with the central pivot; List.Sort is not stable, so equal distances may come in any
    ''' order.
    ''' </summary>
    Private _sortedPivots As List(Of Pivot)
    ''' <summary>
    ''' Pivot plane of the region; its normal is the axis for hole angles and its XY transform maps
    ''' slot holes into pivot-local coordinates.
    ''' </summary>
    Private _pivotPlane As CoordinatePlane3
    ''' <summary>
    ''' Mast length minus rock-drill length of the rig, fixed at construction.
    ''' </summary>
    Private _mastOffset As Double

    ''' <summary>
    ''' Absolute tolerance, in the units of Spacing, for deciding that one pivot lies exactly one
    ''' spacing (or half a spacing) from another pivot's drill line.
    ''' </summary>
    Private Const Tolerance As Double = 0.001

    ''' <summary>
    ''' Stores the meshes and rig in fields declared by RingGenerator; drill must not be Nothing
    ''' because the mast offset is read from it at once.
    ''' </summary>
    Public Sub New(ByVal voidMeshes As IEnumerable(Of Mesh), ByVal drillingVolumeMeshes As IEnumerable(Of Mesh), ByVal contactMeshes As IEnumerable(Of Mesh), ByVal drill As DrillRig)
        Me._voidMeshes = voidMeshes
        Me._drillingVolumeMeshes = drillingVolumeMeshes
        Me._contactMeshes = contactMeshes
        Me._Drill = drill
        Me._mastOffset = Me._Drill.MastLength - Me._Drill.MastRockDrillLength
    End Sub

#Region "Inherited"

    ''' <summary>
    ''' Sets up per-call state, slices the geometry, checks contacts, then generates, sorts and
    ''' numbers holes. It returns an empty named ring when the region has no fixed pivots, Nothing
    ''' when the pivot path yields no hole, and otherwise a ring; the slot path returns its ring
    ''' even when empty.
    ''' </summary>
    Public Overrides Function GenearateRing(ByVal parameters As DrillingParameters, ByVal ringPlane As Plane3, ByVal referencePoint As Point3, ByVal drillDirection As Vector3, ByVal pivotingRegion As PivotingRegion2, ByVal pivotRegionIsDrift As Boolean, ByVal maxLength As Double, ByVal cancellationToken As CancellationToken, ByVal slot As Slot) As Ring
        Me._cancellationToken = cancellationToken
        Me._parameters = parameters
        Me._ringPlane = ringPlane
        Me._drillDirection = drillDirection
        If slot IsNot Nothing Then
            ' A slot overrides the caller's drill direction: holes point against the slot's
            ' coordinate normal, so a normal of (0,0,1) gives a direction of (0,0,-1).
            Me._drillDirection = -1.0 * slot.Coordinates.normal
        End If
        Me._pivotingRegion = pivotingRegion
        Me._pivotPlane = Me._pivotingRegion.PivotPlane
        ' The length cap is the smaller limit, so 30 and 25 give 25; every hole generated later
        ' uses this cap.
        Me._maxLength = Math.Min(Me._parameters.MaxHoleLength, maxLength)

        Dim spacing As Double = Me._parameters.Spacing
        Dim ring As New Ring(String.Format(My.Resources.str_Auto_Generated_Ring_Spacing, spacing.ToString, My.Resources.String38, Environment.NewLine))
        ring.plane = Me._ringPlane
        ' The cross product is perpendicular to both the ring normal and the drill direction, so
        ' it lies in the ring plane across the drill direction.
        Me._orthogonalVector = Me._ringPlane.normal.crossProduct(Me._drillDirection)
        ' Slice runs before the contact check below, which reads _contactSegments.
        Me.Slice()
        ' Boundary segments are kept only for drift regions; otherwise the field is cleared so a
        ' value from an earlier call is not reused.
        If pivotRegionIsDrift Then
            Me._pivotingRegionBoundarySegments = Me._pivotingRegion.PlacementBoundary(Me._ringPlane).GetSegments
        Else
            Me._pivotingRegionBoundarySegments = Nothing
        End If
        ' Fails the whole request when contact meshes exist yet no contact segments were found,
        ' unless contacts are ignored; with no contact meshes the check is skipped.
        If Me._contactMeshes.Count > 0 AndAlso Me._contactSegments.Count = 0 AndAlso Not Me._parameters.IgnoreContacts Then
            Throw New DrillingException(My.Resources.str_No_Ore)
        End If

        Me._extremePoints = Me._pivotingRegion.FindExtremePoints(Me._drillDirection)
        Me._fixedPivots = Me._pivotingRegion.FixedPivots
        ' No fixed pivots gives an empty but named ring rather than Nothing, unlike the pivot path
        ' further down.
        If Me._fixedPivots Is Nothing OrElse Me._fixedPivots.Count = 0 Then
            Return ring
        End If
        Me._centralPivot = Me.FindCentralPivot(Me._fixedPivots)
        Me._sortedPivots = New List(Of Pivot)(Me._fixedPivots)
        ' Sort key is the 2D distance of each pivot's local point from the central pivot, nearest
        ' first.
        Me._sortedPivots.Sort(New Comparison(Of Pivot)(Function(p1 As Pivot, p2 As Pivot) Point2.DistanceBetween(Me._centralPivot.LocalPoint, p1.LocalPoint).CompareTo(Point2.DistanceBetween(Me._centralPivot.LocalPoint, p2.LocalPoint))))
        ' Fresh accumulators for this call; every generation helper appends to these two lists.
        Me._holes = New List(Of Hole)()
        Me._pivotPoints = New List(Of Point3)()

        ' Slot path: ring and slot are linked both ways and the ring is returned even if no hole
        ' was produced.
        If slot IsNot Nothing Then
            Me.GenerateSlotHoles(slot)
            ring.Slot = slot
            slot.Ring = ring
        Else
            Me.GeneratePivotHoles()
            ' A pivot path with no hole at all yields Nothing, so the caller can tell a failed
            ' ring from an empty slot ring.
            If Me._holes.Count = 0 Then
                Return Nothing
            End If
        End If

        If (Me._holes IsNot Nothing) AndAlso (Me._holes.Count > 0) Then
            ' Holes arrive grouped by pivot and fan side; sorting by position in the pivot plane
            ' along the drill direction gives the final order before numbering.
            Me._holes = HoleListExtension.SortHolesByPosition(Me._holes, Me._pivotPlane, Me._drillDirection, ring.Slot)
        End If
        ' Ids are the 1-based position after sorting, written as strings "1", "2" and so on.
        Dim holeNumber As Integer = 0
        For Each currentHole As Hole In Me._holes
            holeNumber += 1
            currentHole.Id = holeNumber.ToString
            ring.Holes.Add(currentHole)
        Next
        ' Pivot points collected during generation; the multi-pivot and alternating paths skip
        ' duplicates, AddPivotHoles does not.
        ring.PivotPoints = Me._pivotPoints

        Return ring
    End Function

#End Region

    ''' <summary>
    ''' Picks the pivot whose local point is nearest the centroid of all local points. Example:
    ''' points (0,0), (2,0) and (10,0) have centroid (4,0); distances 4, 2 and 6 select (2,0).
    ''' Strict less-than keeps the earlier pivot on ties; an empty list gives Nothing and a single
    ''' pivot is returned as is.
    ''' </summary>
    Private Function FindCentralPivot(ByVal pivots As List(Of Pivot)) As Pivot
        If (pivots Is Nothing) OrElse (pivots.Count = 0) Then
            Return Nothing
        ElseIf pivots.Count = 1 Then
            Return pivots.First
        Else
            Dim points As List(Of Point2) = pivots.Select(Function(point As Pivot) point.LocalPoint).ToList
            Dim centroid As Point2 = Point2.Centroid(points)

            Dim minDistance As Double = Double.MaxValue
            Dim result As Pivot = Nothing
            For Each candidate As Pivot In pivots
                Dim distance As Double = Point2.DistanceBetween(centroid, candidate.LocalPoint)
                If distance < minDistance Then
                    minDistance = distance
                    result = candidate
                End If
            Next
            Return result
        End If
    End Function

    ''' <summary>
    ''' Chains from the first pivot of the list; in the multi-pivot path that list is ordered from
    ''' the central pivot, so the chain normally starts there.
    ''' </summary>
    Private Function FindParallelPivots(ByVal drillDirection As Vector3, ByVal spacing As Double, ByVal allPivots As List(Of Pivot)) As List(Of Pivot)
        If (allPivots Is Nothing) OrElse (allPivots.Count = 0) Then
            Return Nothing
        End If
        Return Me.FindParallelPivots(allPivots.First, drillDirection, spacing, allPivots)
    End Function

    ''' <summary>
    ''' Breadth-first chain of pivots exactly one spacing apart, measured from each candidate to the
    ''' drill-direction line through the pivot being expanded. Candidates nearer than spacing are
    ''' dropped for good, farther ones stay for the next round. Example with spacing 2 and pivots
    ''' offset 0, 2, 4 and 5 across the drill direction from origin 0: round one queues 2 and keeps
    ''' 4 and 5; from 2, pivot 4 is queued and 5 kept; from 4, pivot 5 lies at 1 and is dropped,
    ''' giving 0, 2, 4.
    ''' </summary>
    Private Function FindParallelPivots(ByVal origin As Pivot, ByVal drillDirection As Vector3, ByVal spacing As Double, ByVal allPivots As List(Of Pivot)) As List(Of Pivot)
        If allPivots Is Nothing OrElse allPivots.Count = 0 Then
            Return Nothing
        End If
        If origin Is Nothing Then
            ' Without an origin the whole list is returned unfiltered.
            Return allPivots
        End If
        ' remaining starts non-empty here, which the post-test inner loop needs for its first
        ' Dequeue.
        Dim remaining As New Queue(Of Pivot)(allPivots)
        Dim pending As New Queue(Of Pivot)
        pending.Enqueue(origin)
        Dim result As New List(Of Pivot)
        Do While pending.Count > 0
            Dim current As Pivot = pending.Dequeue
            result.Add(current)
            Dim farther As New Queue(Of Pivot)
            Do
                Dim candidate As Pivot = remaining.Dequeue
                ' Reference comparison skips the pivot being expanded; since it is not put into
                ' farther, it leaves the pool.
                If candidate IsNot current Then
                    Dim distance As Double = Line.getDistance(candidate.ToWorld, New Line(current.ToWorld, drillDirection))
                    Dim atSpacing As Boolean = Math.Abs(distance - spacing) <= Tolerance
                    If atSpacing Then
                        pending.Enqueue(candidate)
                    ElseIf distance - spacing >= Tolerance Then
                        farther.Enqueue(candidate)
                    End If
                End If
            Loop While remaining.Count <> 0
            ' Each round scans only pivots that were farther than spacing from every pivot
            ' expanded so far.
            remaining = farther
            ' Once no candidates remain, pivots still queued are appended without being expanded
            ' and the search ends.
            If remaining.Count = 0 Then
                If pending.Count > 0 Then
                    result.AddRange(pending)
                End If
                Exit Do
            End If
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Chooses the pivots that get parallel holes: Nothing unless ParallelHoles is on, a direction
    ''' is given and pivots exist. With shouldUseFirstParallelPivot the chain from the first pivot
    ''' is used; otherwise the chain restarts from the first pivot found half a spacing from the
    ''' first pivot's drill line, e.g. at 1.5 for spacing 3, shifting the set by half a spacing.
    ''' Nothing when no such pivot exists; the initial chain then only serves as a non-empty check.
    ''' </summary>
    Private Function FindParallelPivotSet(ByVal fixedPivots As List(Of Pivot), ByVal shouldUseFirstParallelPivot As Boolean, ByVal drillDirection As Vector3) As List(Of Pivot)
        If (fixedPivots Is Nothing) OrElse (fixedPivots.Count = 0) Then
            Return Nothing
        ElseIf drillDirection Is Nothing Then
            Return Nothing
        ElseIf Not Me._parameters.ParallelHoles Then
            Return Nothing
        Else
            Dim pivots As List(Of Pivot) = Me.FindParallelPivots(drillDirection, Me._parameters.Spacing, fixedPivots)
            If (pivots Is Nothing) OrElse (pivots.Count = 0) Then
                Return Nothing
            ElseIf shouldUseFirstParallelPivot Then
                Return pivots
            Else
                Dim halfSpacing As Double = Me._parameters.Spacing / 2
                Dim start As Pivot = fixedPivots.First
                For Each candidate As Pivot In fixedPivots
                    If candidate IsNot start Then
                        Dim distance As Double = Line.getDistance(candidate.ToWorld, New Line(start.ToWorld, drillDirection))
                        If Math.Abs(distance - halfSpacing) <= Tolerance Then
                            Return Me.FindParallelPivots(candidate, drillDirection, Me._parameters.Spacing, fixedPivots)
                        End If
                    End If
                Next
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds one straight hole per chained pivot along the drill direction. iteration is compared
    ''' with zero to pick the plain or the half-spacing-shifted chain. Fewer than two chained pivots
    ''' or fewer than two valid holes yields Nothing, so any returned list pairs at least two holes
    ''' with their pivots.
    ''' </summary>
    Private Function GenerateParallelHoles(ByVal fixedPivots As List(Of Pivot), ByVal iteration As Integer, ByVal drillDirection As Vector3, ByVal parameters As DrillingParameters) As List(Of PivotHole)
        If Not (drillDirection IsNot Nothing AndAlso fixedPivots IsNot Nothing) OrElse fixedPivots.Count = 0 Then
            Return Nothing
        Else
            Dim parallelPivots As List(Of Pivot) = Me.FindParallelPivotSet(fixedPivots, iteration <= 0, drillDirection)
            If parallelPivots IsNot Nothing AndAlso Not parallelPivots.Count < 2 Then
                Dim holes As New List(Of PivotHole)()
                For Each parallelPivot As Pivot In parallelPivots
                    Dim collar As Point3 = parallelPivot.ToWorld
                    ' With the parameters passed from GenerateMultiPivotHoles this cap equals
                    ' _maxLength, which was already limited by MaxHoleLength.
                    Dim parallelHole As Hole = Me.GenerateHole(New Line(collar, drillDirection), parameters.HoleRadius, Math.Min(parameters.MaxHoleLength, Me._maxLength), parameters.IgnoreContacts, parameters.ExtendToBreakthrough, parameters.OffsetToContact, parameters.UseTrueOffset)
                    If Me.IsValidHole(parallelHole, parallelPivot) Then
                        holes.Add(New PivotHole(parallelPivot, parallelHole))
                    End If
                Next
                If (holes IsNot Nothing) AndAlso holes.Count > 1 Then
                    Return holes
                End If
            End If
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Keeps pivots whose local x lies outside the closed x-interval spanned by the two given
    ''' pivots; y is zeroed, so the collinearity test always passes and only x matters. Example:
    ''' bounds at x 1 and 5 remove pivots at 1, 3 and 5 and keep 0 and 6. Empty input or a missing
    ''' bound gives Nothing.
    ''' </summary>
    Private Function RemovePivotsBetween(ByVal allPivots As List(Of Pivot), ByVal other1 As Pivot, ByVal other2 As Pivot) As List(Of Pivot)
        If (allPivots Is Nothing) OrElse (allPivots.Count = 0) Then
            Return Nothing
        ElseIf (other1 Is Nothing) OrElse (other2 Is Nothing) Then
            Return Nothing
        Else
            Dim pivots As New List(Of Pivot)()
            For Each candidate As Pivot In allPivots
                If Not Me.IsOnSegment(New Point2(other1.LocalPoint.x, 0), New Point2(other2.LocalPoint.x, 0), New Point2(candidate.LocalPoint.x, 0)) Then
                    pivots.Add(candidate)
                End If
            Next
            Return pivots
        End If
    End Function

    ''' <summary>
    ''' Uses the two pivots of fixedPivots farthest from referencePivot as interval ends.
    ''' fixedPivots is sorted in place, changing the caller's list, and needs at least two entries;
    ''' GenerateParallelHoles only returns two or more holes, which meets this.
    ''' </summary>
    Private Function RemovePivotsBetween(ByVal allPivots As List(Of Pivot), ByVal fixedPivots As List(Of Pivot), ByVal referencePivot As Pivot) As List(Of Pivot)
        fixedPivots.Sort(New Comparison(Of Pivot)(Function(p1 As Pivot, p2 As Pivot) Point2.DistanceBetween(referencePivot.LocalPoint, p1.LocalPoint).CompareTo(Point2.DistanceBetween(referencePivot.LocalPoint, p2.LocalPoint))))
        Dim other1 As Pivot = fixedPivots(fixedPivots.Count - 2)
        Dim other2 As Pivot = fixedPivots(fixedPivots.Count - 1)
        Return Me.RemovePivotsBetween(allPivots, other1, other2)
    End Function

    ''' <summary>
    ''' Plane through the world midpoint of the two pivots farthest from referencePivot, with
    ''' intactPlane's normal, so it sits halfway between the outer ends of the parallel set. Sorts
    ''' fixedPivots in place. Nothing with fewer than two pivots or a missing plane or reference;
    ''' the caller then falls back to the original plane.
    ''' </summary>
    Private Function GetMidPlane(ByVal fixedPivots As List(Of Pivot), ByVal intactPlane As Plane3, ByVal referencePivot As Pivot) As Plane3
        Dim plane As Plane3 = Nothing
        If (fixedPivots IsNot Nothing) AndAlso (fixedPivots.Count >= 2) AndAlso (intactPlane IsNot Nothing) AndAlso (referencePivot IsNot Nothing) Then
            fixedPivots.Sort(New Comparison(Of Pivot)(Function(p1 As Pivot, p2 As Pivot) Point2.DistanceBetween(referencePivot.LocalPoint, p1.LocalPoint).CompareTo(Point2.DistanceBetween(referencePivot.LocalPoint, p2.LocalPoint))))
            Dim pivot1 As Pivot = fixedPivots(fixedPivots.Count - 2)
            Dim pivot2 As Pivot = fixedPivots(fixedPivots.Count - 1)
            Dim segment As New LineSegment(pivot1.ToWorld, pivot2.ToWorld)
            Dim centre As Point3 = segment.getPointAt(segment.Length / 2)
            plane = New Plane3(centre, intactPlane.normal)
        Else
            plane = Nothing
        End If
        Return plane
    End Function

    ''' <summary>
    ''' Returns, relative to the plane, the hole with the smallest signed collar distance, the pivot
    ''' with the smallest signed distance, then the largest hole and pivot. Exact equality with the
    ''' found extreme means ties resolve to the first in list order. A Nothing or empty list leaves
    ''' its two items Nothing; a Nothing plane returns Nothing for the whole tuple.
    ''' </summary>
    Private Function FindExtremeHolesAndPivots(ByVal fixedPivots As List(Of Pivot), ByVal holes As List(Of Hole), ByVal intactPlane As Plane3) As Tuple(Of Hole, Pivot, Hole, Pivot)
        Dim maxPivot As Pivot = Nothing
        Dim minPivot As Pivot = Nothing
        Dim maxHole As Hole = Nothing
        Dim minHole As Hole = Nothing

        If intactPlane Is Nothing Then
            Return Nothing
        End If
        If (fixedPivots IsNot Nothing) AndAlso (fixedPivots.Count > 0) Then
            Dim maxPivotDistance As Double = fixedPivots.Max(Function(p As Pivot) intactPlane.signedDistanceTo(p.ToWorld))
            Dim minPivotDistance As Double = fixedPivots.Min(Function(p As Pivot) intactPlane.signedDistanceTo(p.ToWorld))
            maxPivot = fixedPivots.Where(Function(p As Pivot) intactPlane.signedDistanceTo(p.ToWorld) = maxPivotDistance).ElementAtOrDefault(0)
            minPivot = fixedPivots.Where(Function(p As Pivot) intactPlane.signedDistanceTo(p.ToWorld) = minPivotDistance).ElementAtOrDefault(0)
        End If
        If (holes IsNot Nothing) AndAlso (holes.Count > 0) Then
            Dim maxHoleDistance As Double = holes.Max(Function(h As Hole) intactPlane.signedDistanceTo(h.Collar))
            Dim minHoleDistance As Double = holes.Min(Function(h As Hole) intactPlane.signedDistanceTo(h.Collar))
            maxHole = holes.Where(Function(h As Hole) intactPlane.signedDistanceTo(h.Collar) = maxHoleDistance).ElementAtOrDefault(0)
            minHole = holes.Where(Function(h As Hole) intactPlane.signedDistanceTo(h.Collar) = minHoleDistance).ElementAtOrDefault(0)
        End If
        Return New Tuple(Of Hole, Pivot, Hole, Pivot)(minHole, minPivot, maxHole, maxPivot)
    End Function

    ''' <summary>
    ''' Item2 collects pivots for which Plane3.testPoint is True, Item1 the rest; input order is
    ''' kept within each list.
    ''' </summary>
    Private Function SplitPivotsByPlane(ByVal allPivots As List(Of Pivot), ByVal plane As Plane3) As Tuple(Of List(Of Pivot), List(Of Pivot))
        Dim otherSidePivots As New List(Of Pivot)
        Dim planeSidePivots As New List(Of Pivot)
        For Each candidate As Pivot In allPivots
            Dim position As Point3 = candidate.ToWorld
            If Plane3.testPoint(position, plane) Then
                planeSidePivots.Add(candidate)
            Else
                otherSidePivots.Add(candidate)
            End If
        Next
        Return New Tuple(Of List(Of Pivot), List(Of Pivot))(otherSidePivots, planeSidePivots)
    End Function

    ''' <summary>
    ''' Dispatch on pivot count: one pivot fans both ways, two pivots coordinate two fans, three or
    ''' more combine parallel holes, a central fan and alternating fans.
    ''' </summary>
    Private Sub GeneratePivotHoles()
        Dim pivots As New List(Of Pivot)(Me._sortedPivots)
        Dim isEmpty As Boolean = pivots.Count = 0
        If isEmpty Then
            Return
        End If
        Select Case pivots.Count
            Case 1
                Me.GenerateSinglePivotHoles(pivots.First, Me._parameters.MinAngle, Me._parameters.MaxAngle, Me._cancellationToken)
            Case 2
                Me.GenerateTwoPivotHoles(pivots, Me._parameters.MinAngle, Me._parameters.MaxAngle, Me._parameters.DicingParameter, Me._drillDirection, Me._cancellationToken)
            Case Else
                Me.GenerateMultiPivotHoles(pivots, Me._parameters.MinAngle, Me._parameters.MaxAngle, Me._parameters.DicingParameter, Me._drillDirection, Me._cancellationToken)
        End Select
    End Sub

    ''' <summary>
    ''' Starts a full fan around one pivot that respects MaximumHoleCount, blocks on it, and records
    ''' the pivot only if it produced holes. The cancellation check sits between start and wait, so
    ''' a cancel before waiting throws instead of blocking.
    ''' </summary>
    Private Sub GenerateSinglePivotHoles(ByVal start As Pivot, ByVal minAngle As Double, ByVal maxAngle As Double, ByVal cancelToken As CancellationToken)
        Dim isMissing As Boolean = start Is Nothing
        If isMissing Then
            Return
        End If
        Dim fanTask As Task(Of List(Of Hole)) = Me.StartFanTask(start, minAngle, maxAngle, cancelToken)
        Me._cancellationToken.ThrowIfCancellationRequested()
        Dim holes As List(Of Hole) = fanTask.Result
        If fanTask.IsFaulted Then
            Throw fanTask.Exception
        End If
        If holes IsNot Nothing AndAlso holes.Count > 0 Then
            Me._holes.AddRange(holes)
            Me._pivotPoints.Add(start.ToWorld)
        End If
    End Sub

    ''' <summary>
    ''' Two-pivot case. If parallel holes are on and the pivots lie exactly one spacing apart across
    ''' the drill direction, each gets a straight hole and a fan side outward from it. Otherwise one
    ''' pivot fans fully and the other fills only the remaining side, starting from the first fan's
    ''' outermost hole on that side.
    ''' </summary>
    Private Sub GenerateTwoPivotHoles(ByVal pivots As List(Of Pivot), ByVal minAngle As Double, ByVal maxAngle As Double, ByVal dicingParameter As Integer, ByVal drillDirection As Vector3, ByVal cancellationToken As CancellationToken)
        If pivots Is Nothing OrElse Not pivots.Count = 2 Then
            Return
        End If
        Dim first As Pivot = pivots.First
        Dim last As Pivot = pivots.Last
        Dim centre As Point3 = Point3.midpoint(first.ToWorld, last.ToWorld)
        Dim centreLine As New Line(centre, drillDirection)
        ' The split plane passes through the pivots' midpoint with its normal perpendicular to
        ' both drill direction and ring normal, so it separates the two pivots across the ring.
        Dim splitPlane As New Plane3(centre, centreLine.Direction.crossProduct(Me._ringPlane.normal).norm)
        Dim pivotA As Pivot = Nothing
        Dim pivotB As Pivot = Nothing
        ' The pivot on the testPoint True side becomes A; below, A's side ends at minAngle and B's
        ' at maxAngle.
        If Plane3.testPoint(first.ToWorld, splitPlane) Then
            pivotA = first
            pivotB = last
        Else
            pivotA = last
            pivotB = first
        End If
        Dim isAtSpacing As Boolean = False
        Dim distance As Double = Line.getDistance(pivotA.ToWorld, New Line(pivotB.ToWorld, drillDirection))
        ' Distance of A from B's drill line matched against Spacing within Tolerance; with Spacing
        ' 2.5, a distance of 2.4995 matches and 2.49 does not.
        isAtSpacing = Math.Abs(distance - Me._parameters.Spacing) <= Tolerance

        If Me._parameters.ParallelHoles AndAlso isAtSpacing Then
            Dim holeA As Hole = Me.GenerateHole(New Line(pivotA.ToWorld, drillDirection), Me._parameters.HoleRadius, Me._maxLength, Me._parameters.IgnoreContacts, Me._parameters.ExtendToBreakthrough, Me._parameters.OffsetToContact, Me._parameters.UseTrueOffset)
            If Not Me.IsValidHole(holeA, pivotA) Then
                holeA = Nothing
            End If
            Dim holeB As Hole = Me.GenerateHole(New Line(pivotB.ToWorld, drillDirection), Me._parameters.HoleRadius, Me._maxLength, Me._parameters.IgnoreContacts, Me._parameters.ExtendToBreakthrough, Me._parameters.OffsetToContact, Me._parameters.UseTrueOffset)
            If Not Me.IsValidHole(holeB, pivotB) Then
                holeB = Nothing
            End If
            If holeA IsNot Nothing Then
                Me._holes.Add(holeA)
                Me._pivotPoints.Add(pivotA.ToWorld)
            End If
            If holeB IsNot Nothing Then
                Me._holes.Add(holeB)
                Me._pivotPoints.Add(pivotB.ToWorld)
            End If
            ' Without a valid straight hole the fan starts at the angle limit with no spacing
            ' reference. A sweeps toward minAngle and B toward maxAngle; both tasks run
            ' concurrently and are waited on in turn.
            Dim startAngleA As Double = maxAngle
            If holeA IsNot Nothing Then
                startAngleA = Me.GetHoleAngle(holeA, drillDirection, Me._pivotPlane.normal)
            End If
            Dim taskA As Task(Of List(Of Hole)) = Me.StartFanTask(pivotA, holeA, startAngleA, minAngle, drillDirection, cancellationToken)
            Dim startAngleB As Double = minAngle
            If holeB IsNot Nothing Then
                startAngleB = Me.GetHoleAngle(holeB, drillDirection, Me._pivotPlane.normal)
            End If
            Dim taskB As Task(Of List(Of Hole)) = Me.StartFanTask(pivotB, holeB, startAngleB, maxAngle, drillDirection, cancellationToken)
            Me._cancellationToken.ThrowIfCancellationRequested()
            Dim holesA As List(Of Hole) = taskA.Result
            If taskA.IsFaulted Then
                Throw taskA.Exception
            End If
            If holesA IsNot Nothing AndAlso holesA.Count > 0 Then
                Me._holes.AddRange(holesA)
                ' When the straight hole exists its pivot point was already added above, so only a
                ' fan-only pivot is added here, and only once.
                If holeA Is Nothing AndAlso Not Me._pivotPoints.Contains(pivotA.ToWorld) Then
                    Me._pivotPoints.Add(pivotA.ToWorld)
                End If
            End If
            Dim holesB As List(Of Hole) = taskB.Result
            If taskB.IsFaulted Then
                Throw taskB.Exception
            End If
            If holesB IsNot Nothing AndAlso holesB.Count > 0 Then
                Me._holes.AddRange(holesB)
                If holeB Is Nothing AndAlso Not Me._pivotPoints.Contains(pivotB.ToWorld) Then
                    Me._pivotPoints.Add(pivotB.ToWorld)
                End If
            End If
        Else
            ' Dicing parameter zero or below: A fans fully first, ignoring MaximumHoleCount, and
            ' is trimmed afterwards.
            If Not dicingParameter > 0 Then
                Dim taskA As Task(Of List(Of Hole)) = Me.StartFanTask(pivotA, maxAngle, minAngle, True, cancellationToken)
                Me._cancellationToken.ThrowIfCancellationRequested()
                Dim holesA As List(Of Hole) = taskA.Result
                If taskA.IsFaulted Then
                    Throw taskA.Exception
                End If
                Dim sortSlot As Slot = Nothing
                Dim sortedHolesA As List(Of Hole) = HoleListExtension.SortHolesByPosition(holesA, Me._pivotPlane, drillDirection, HoleSortOrderEnum.HoleSortOrderReference.descending, sortSlot)
                If holesA IsNot Nothing Then
                    ' Trimming drops the excess from the front of the sorted list: 7 holes with a
                    ' maximum of 5 removes the first 2.
                    If pivotA.MaximumHoleCount > 0 AndAlso holesA.Count > pivotA.MaximumHoleCount Then
                        sortedHolesA.RemoveRange(0, holesA.Count - pivotA.MaximumHoleCount)
                    End If
                    Me.AddPivotHoles(sortedHolesA, pivotA)
                End If
                ' The first hole of A's sorted list becomes B's spacing reference and start angle,
                ' so B sweeps toward maxAngle without crowding A's toes.
                Dim lastHoleA As Hole = If(sortedHolesA IsNot Nothing, sortedHolesA.First, Nothing)
                Dim startAngleB As Double = minAngle
                If lastHoleA IsNot Nothing Then
                    startAngleB = Me.GetHoleAngle(lastHoleA, drillDirection, Me._pivotPlane.normal)
                End If
                Dim taskB As Task(Of List(Of Hole)) = Task(Of List(Of Hole)).Factory.StartNew(Function() Me.GenerateFanSide(pivotB, lastHoleA, startAngleB, maxAngle), cancellationToken)
                Me._cancellationToken.ThrowIfCancellationRequested()
                ' holesA now holds B's result and is recorded under pivot B.
                holesA = taskB.Result
                If taskB.IsFaulted Then
                    Throw taskB.Exception
                End If
                Me.AddPivotHoles(holesA, pivotB)
            Else
                ' A positive dicing parameter mirrors the order: B fans fully first and A fills
                ' the remaining side toward minAngle.
                Dim taskB As Task(Of List(Of Hole)) = Me.StartFanTask(pivotB, minAngle, maxAngle, True, cancellationToken)
                Me._cancellationToken.ThrowIfCancellationRequested()
                Dim holesB As List(Of Hole) = taskB.Result
                If taskB.IsFaulted Then
                    Throw taskB.Exception
                End If
                Dim sortSlot As Slot = Nothing
                Dim sortedHolesB As List(Of Hole) = HoleListExtension.SortHolesByPosition(holesB, Me._pivotPlane, drillDirection, HoleSortOrderEnum.HoleSortOrderReference.descending, sortSlot)
                ' Reverse, RemoveRange and Reverse drop the excess from the end: 7 holes with a
                ' maximum of 5 keeps the first 5.
                If holesB IsNot Nothing AndAlso pivotB.MaximumHoleCount > 0 AndAlso holesB.Count > pivotB.MaximumHoleCount Then
                    sortedHolesB.Reverse()
                    sortedHolesB.RemoveRange(0, holesB.Count - pivotB.MaximumHoleCount)
                    sortedHolesB.Reverse()
                End If
                Me.AddPivotHoles(sortedHolesB, pivotB)
                Dim lastHoleB As Hole = Nothing
                If sortedHolesB IsNot Nothing AndAlso sortedHolesB.Count > 0 Then
                    ' The last hole of B's sorted list becomes A's spacing reference and start
                    ' angle.
                    lastHoleB = sortedHolesB.Last
                End If
                Dim startAngleA As Double = maxAngle
                If lastHoleB IsNot Nothing Then
                    startAngleA = Me.GetHoleAngle(lastHoleB, drillDirection, Me._pivotPlane.normal)
                End If
                Dim taskA As Task(Of List(Of Hole)) = Task(Of List(Of Hole)).Factory.StartNew(Function() Me.GenerateFanSide(pivotA, lastHoleB, startAngleA, minAngle), cancellationToken)
                Me._cancellationToken.ThrowIfCancellationRequested()
                holesB = taskA.Result
                If taskA.IsFaulted Then
                    Throw taskA.Exception
                End If
                Me.AddPivotHoles(holesB, pivotA)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Signed angle from the drill direction to the hole direction about the given normal, folded
    ''' so values above π become negative: 3π/2 returns -π/2. The result serves as a fan start angle
    ''' next to minAngle and maxAngle. Both hole and direction must be non-null or
    ''' ArgumentNullException is thrown.
    ''' </summary>
    Private Function GetHoleAngle(ByVal hole As Hole, ByVal drillDirection As Vector3, ByVal intactPlaneNormal As Vector3) As Double
        If hole Is Nothing Then
            Throw New ArgumentNullException("")
        End If
        If drillDirection Is Nothing Then
            Throw New ArgumentNullException("")
        End If
        Dim angle As Double = Vector3.SignedAngle(drillDirection, hole.Direction, intactPlaneNormal)
        If angle > Math.PI Then
            angle -= 2 * Math.PI
        End If
        Return angle
    End Function

    ''' <summary>
    ''' Appends the holes and the pivot's world point only when at least one hole exists; unlike the
    ''' other paths it does not check for an already recorded pivot point.
    ''' </summary>
    Private Sub AddPivotHoles(ByVal holes As List(Of Hole), ByVal pivot As Pivot)
        If holes IsNot Nothing AndAlso holes.Count > 0 Then
            Me._holes.AddRange(holes)
            Me._pivotPoints.Add(pivot.ToWorld)
        End If
    End Sub

    ''' <summary>
    ''' Tests whether point lies on the closed segment. The cross product must be within 0.1, so the
    ''' allowed distance from the line is 0.1 divided by the segment length; then the projection
    ''' must fall between 0 and the squared length. Example: segment (1,0)-(5,0) and point (3,0)
    ''' give cross 0, dot 8 and squared length 16, so True; (6,0) gives dot 20 and False. Any
    ''' Nothing argument gives False.
    ''' </summary>
    Private Function IsOnSegment(ByVal segmentStart As Point2, ByVal segmentEnd As Point2, ByVal point As Point2) As Boolean
        If segmentStart Is Nothing Then
            Return False
        End If
        If segmentEnd Is Nothing Then
            Return False
        End If
        If point Is Nothing Then
            Return False
        End If
        Dim cross As Double = (point.y - segmentStart.y) * (segmentEnd.x - segmentStart.x) - (point.x - segmentStart.x) * (segmentEnd.y - segmentStart.y)
        Dim collinearTolerance As Double = 0.1
        Dim notCollinear As Boolean = Math.Abs(cross) > collinearTolerance
        If notCollinear Then
            Return False
        End If
        Dim dot As Double = (point.x - segmentStart.x) * (segmentEnd.x - segmentStart.x) + (point.y - segmentStart.y) * (segmentEnd.y - segmentStart.y)
        If dot < 0 Then
            Return False
        End If
        Dim squaredLength As Double = (segmentEnd.x - segmentStart.x) * (segmentEnd.x - segmentStart.x) + (segmentEnd.y - segmentStart.y) * (segmentEnd.y - segmentStart.y)
        If dot > squaredLength Then
            Return False
        End If
        Return True
    End Function

#Region "Pivot Generating Methods"

    ''' <summary>
    ''' Three or more pivots. Parallel straight holes come first when enabled, and pivots within
    ''' their x-range are dropped; the outermost parallel holes then seed a fan on each side, or
    ''' without parallel holes the central pivot fans fully. Leftover pivots are split by a plane,
    ''' through the parallel set's midpoint or else the central pivot, and filled outward side by
    ''' side by GenerateAlternatingFans.
    ''' </summary>
    Private Sub GenerateMultiPivotHoles(ByVal allPivots As List(Of Pivot), ByVal minAngle As Double, ByVal maxAngle As Double, ByVal dicingParameter As Integer, ByVal drillDirection As Vector3, ByVal cancellationToken As CancellationToken)
        If allPivots Is Nothing OrElse Not allPivots.Count > 2 Then
            Return
        End If
        Dim centre As Point3 = Me._centralPivot.ToWorld
        ' Split plane through the central pivot with normal perpendicular to drill direction and
        ' ring normal; signed distances to it order hole collars across the ring.
        Dim splitPlane As New Plane3(centre, drillDirection.crossProduct(Me._ringPlane.normal))
        Dim parallelPivots As New List(Of Pivot)
        Dim remainingPivots As New List(Of Pivot)(allPivots)
        Dim holesA As List(Of Hole)
        Dim outerHoleA As Hole
        Dim holesB As List(Of Hole)
        Dim outerHoleB As Hole

        If Me._parameters.ParallelHoles AndAlso allPivots.Count > 1 Then
            ' dicingParameter acts as the iteration: zero or below chains from the first pivot,
            ' above zero uses the half-spacing-shifted chain.
            Dim pivotHoles As List(Of PivotHole) = Me.GenerateParallelHoles(remainingPivots, dicingParameter, drillDirection, Me._parameters)
            If pivotHoles IsNot Nothing AndAlso pivotHoles.Count > 0 Then
                Me._holes.AddRange(pivotHoles.Select(Function(s As PivotHole) s.Hole))
                Me._pivotPoints.AddRange(pivotHoles.Select(Function(s As PivotHole) s.Pivot.ToWorld()))
                parallelPivots.AddRange(pivotHoles.Select(Function(s As PivotHole) s.Pivot))
                ' Removes every remaining pivot whose local x lies between the two parallel pivots
                ' farthest from the central pivot, those pivots included; this also reorders
                ' parallelPivots.
                remainingPivots = Me.RemovePivotsBetween(remainingPivots, parallelPivots, Me._centralPivot)
            End If
        End If
        ' Stops early when every pivot already has a hole, which only the parallel step can have
        ' produced at this point.
        If Me._holes.Count = allPivots.Count Then
            Return
        End If
        cancellationToken.ThrowIfCancellationRequested()
        holesA = Nothing
        outerHoleA = Nothing
        holesB = Nothing
        outerHoleB = Nothing

        ' More than one hole means parallel holes exist, since they are only kept in twos or more.
        If Me._holes.Count > 1 Then
            Dim extremes As Tuple(Of Hole, Pivot, Hole, Pivot) = Me.FindExtremeHolesAndPivots(parallelPivots, Me._holes, splitPlane)
            outerHoleA = extremes.Item1
            Dim pivotA As Pivot = extremes.Item2
            outerHoleB = extremes.Item3
            Dim pivotB As Pivot = extremes.Item4
            If pivotA IsNot Nothing Then
                remainingPivots.Remove(pivotA)
            End If
            If pivotB IsNot Nothing Then
                remainingPivots.Remove(pivotB)
            End If
            Dim startAngleA As Double = maxAngle
            If outerHoleA IsNot Nothing Then
                startAngleA = Me.GetHoleAngle(outerHoleA, drillDirection, Me._pivotPlane.normal)
            End If
            ' A fans from the angle of the smallest-distance parallel hole toward maxAngle, B from
            ' the largest toward minAngle; each outer hole is also the spacing reference, and both
            ' tasks run concurrently.
            Dim taskA As Task(Of List(Of Hole)) = Me.StartFanTask(pivotA, outerHoleA, startAngleA, maxAngle, drillDirection, cancellationToken)
            Dim startAngleB As Double = minAngle
            If outerHoleB IsNot Nothing Then
                startAngleB = Me.GetHoleAngle(outerHoleB, drillDirection, Me._pivotPlane.normal)
            End If
            Dim taskB As Task(Of List(Of Hole)) = Me.StartFanTask(pivotB, outerHoleB, startAngleB, minAngle, drillDirection, cancellationToken)
            cancellationToken.ThrowIfCancellationRequested()
            holesA = taskA.Result
            If taskA.IsFaulted Then
                Throw taskA.Exception
            End If
            If holesA IsNot Nothing AndAlso holesA.Count > 0 Then
                Me._holes.AddRange(holesA)
                Dim pivotPointA As Point3 = pivotA.ToWorld
                If Not Me._pivotPoints.Contains(pivotPointA) Then
                    Me._pivotPoints.Add(pivotPointA)
                End If
            End If
            holesB = taskB.Result
            If taskB.IsFaulted Then
                Throw taskB.Exception
            End If
            If holesB IsNot Nothing AndAlso holesB.Count > 0 Then
                Me._holes.AddRange(holesB)
                Dim pivotPointB As Point3 = pivotB.ToWorld
                If Not Me._pivotPoints.Contains(pivotPointB) Then
                    Me._pivotPoints.Add(pivotPointB)
                End If
            End If
            ' Extremes are recomputed after the fans extended _holes, and the pivots found are
            ' removed from the remaining set again.
            extremes = Me.FindExtremeHolesAndPivots(parallelPivots, Me._holes, splitPlane)
            outerHoleA = extremes.Item1
            pivotA = extremes.Item2
            outerHoleB = extremes.Item3
            pivotB = extremes.Item4
            If pivotA IsNot Nothing Then
                remainingPivots.Remove(pivotA)
            End If
            If pivotB IsNot Nothing Then
                remainingPivots.Remove(pivotB)
            End If
        Else
            ' No parallel holes: the central pivot leaves the remaining set and fans both ways,
            ' first side toward maxAngle, honouring MaximumHoleCount.
            Dim centralIndex As Integer = remainingPivots.IndexOf(Me._centralPivot)
            If Not centralIndex < 0 Then
                remainingPivots.RemoveAt(centralIndex)
            End If
            Dim centralPivot As Pivot = Me._centralPivot
            Dim fanTask As Task(Of List(Of Hole)) = Me.StartFanTask(centralPivot, maxAngle, minAngle, cancellationToken)
            Dim fanHoles As List(Of Hole) = fanTask.Result
            If fanTask.IsFaulted Then
                Throw fanTask.Exception
            End If
            If fanHoles IsNot Nothing AndAlso fanHoles.Count > 0 Then
                Me._holes.AddRange(fanHoles)
                Dim centralPoint As Point3 = centralPivot.ToWorld
                If Not Me._pivotPoints.Contains(centralPoint) Then
                    Me._pivotPoints.Add(centralPoint)
                End If
            End If
        End If

        ' With no pivot list only hole extremes are found: the outermost collars on each side of
        ' the split plane across all holes so far, which seed the alternating fans.
        Dim outerHoles As Tuple(Of Hole, Pivot, Hole, Pivot) = Me.FindExtremeHolesAndPivots(Nothing, Me._holes, splitPlane)
        outerHoleA = outerHoles.Item1
        outerHoleB = outerHoles.Item3
        ' The parallel set's mid plane splits the leftover pivots when at least two parallel
        ' pivots exist; otherwise the central split plane is used.
        Dim midPlane As Plane3 = Me.GetMidPlane(parallelPivots, splitPlane, Me._centralPivot)
        Dim intactPlane As Plane3 = If(midPlane IsNot Nothing, midPlane, splitPlane)
        ' Each side is sorted nearest-first to the central pivot, so fans proceed outward from the
        ' middle.
        Dim sides As Tuple(Of List(Of Pivot), List(Of Pivot)) = Me.SplitAndSortPivots(remainingPivots, intactPlane)
        Dim pivotsA As New Queue(Of Pivot)(sides.Item1)
        Dim pivotsB As New Queue(Of Pivot)(sides.Item2)
        Me.GenerateAlternatingFans(pivotsA, outerHoleA, pivotsB, outerHoleB, minAngle, maxAngle, drillDirection, Me._pivotPlane.normal, cancellationToken)
    End Sub

#End Region

    ''' <summary>
    ''' Wraps a full fan in a started task; the token only keeps the task from starting once
    ''' cancelled, while the sweep itself polls the _cancellationToken field.
    ''' </summary>
    Private Function StartFanTask(ByVal pivot As Pivot, ByVal firstEndAngle As Double, ByVal secondEndAngle As Double, ByVal cancelToken As CancellationToken) As Task(Of List(Of Hole))
        Dim fanTask As Task(Of List(Of Hole)) = Task(Of List(Of Hole)).Factory.StartNew(Function() Me.GenerateFan(pivot, firstEndAngle, secondEndAngle), cancelToken)
        Return fanTask
    End Function

    ''' <summary>
    ''' Same as above with ignoreMaximumHoleCount forwarded, so the caller can trim the fan
    ''' afterwards.
    ''' </summary>
    Private Function StartFanTask(ByVal pivot As Pivot, ByVal firstEndAngle As Double, ByVal secondEndAngle As Double, ByVal ignoreMaximumHoleCount As Boolean, ByVal cancelToken As CancellationToken) As Task(Of List(Of Hole))
        Dim fanTask As Task(Of List(Of Hole)) = Task(Of List(Of Hole)).Factory.StartNew(Function() Me.GenerateFan(pivot, firstEndAngle, secondEndAngle, ignoreMaximumHoleCount), cancelToken)
        Return fanTask
    End Function

    ''' <summary>
    ''' Single fan side from startAngle toward endAngle, with otherHole as the spacing reference for
    ''' its first hole.
    ''' </summary>
    Private Function StartFanTask(ByVal pivot As Pivot, ByVal otherHole As Hole, ByVal startAngle As Double, ByVal endAngle As Double, ByVal drillDirection As Vector3, ByVal cancelToken As CancellationToken) As Task(Of List(Of Hole))
        Dim fanTask As Task(Of List(Of Hole)) = Task(Of List(Of Hole)).Factory.StartNew(Function() Me.GenerateFanSide(pivot, otherHole, startAngle, endAngle), cancelToken)
        Return fanTask
    End Function

    ''' <summary>
    ''' Slot path. Pivots lying between the slot's first and last outer holes, seen in pivot-plane
    ''' XY coordinates, are excluded. The rest are split by the plane through the central pivot,
    ''' sorted by distance from the fixed pivot nearest the slot line, and filled outward by
    ''' alternating fans seeded with the outer holes. A slot without holes or outer holes does
    ''' nothing.
    ''' </summary>
    Private Sub GenerateSlotHoles(ByVal slot As Slot)
        If (slot Is Nothing) OrElse (slot.Holes.Count = 0) Then
            Return
        End If
        Dim pivots As New List(Of Pivot)(Me._sortedPivots)
        Dim outerHoles As Hole() = slot.OuterHoles
        If (outerHoles Is Nothing) OrElse (outerHoles.Length = 0) Then
            Return
        End If
        Dim firstHole As Hole = outerHoles(0)
        Dim lastHole As Hole = outerHoles(outerHoles.Length - 1)
        ' The XY transform maps world collars and toes into the pivot plane so they compare with
        ' pivot local points.
        Dim xyTransform As Double(,) = Me._pivotPlane.getXYTransform
        Dim firstCollar As Point3 = Point3Extensions.transform(firstHole.Collar, xyTransform)
        Dim firstToe As Point3 = Point3Extensions.transform(firstHole.Toe, xyTransform)
        Dim lastCollar As Point3 = Point3Extensions.transform(lastHole.Collar, xyTransform)
        Dim lastToe As Point3 = Point3Extensions.transform(lastHole.Toe, xyTransform)
        Dim excludedPivots As New List(Of Pivot)
        For Each candidate As Pivot In pivots
            ' A pivot that Point2.WhichSide places on different sides of the first and last hole
            ' lines lies between the two outer holes and is dropped.
            Dim firstSide As Integer = Point2.WhichSide(New Point2(firstCollar.x, firstCollar.y), New Point2(firstToe.x, firstToe.y), candidate.LocalPoint)
            Dim lastSide As Integer = Point2.WhichSide(New Point2(lastCollar.x, lastCollar.y), New Point2(lastToe.x, lastToe.y), candidate.LocalPoint)
            If Not firstSide = lastSide Then
                excludedPivots.Add(candidate)
            End If
        Next
        Dim hasExcluded As Boolean = excludedPivots.Count > 0
        If hasExcluded Then
            pivots = pivots.Except(excludedPivots).ToList
        End If
        Dim centre As Point3 = Me._centralPivot.ToWorld
        Dim centreLine As New Line(centre, Me._drillDirection)
        Dim splitPlane As New Plane3(centre, centreLine.Direction.crossProduct(Me._ringPlane.normal))
        Dim slotLine As New Line(slot.Coordinates.origin, slot.Toe)
        ' The pivot nearest the slot line is the sort origin, so pivots near the slot get their
        ' fans first.
        Dim nearestPivot As Pivot = Me._pivotingRegion.FindNearestFixedPivot(slotLine)
        Dim sides As Tuple(Of List(Of Pivot), List(Of Pivot)) = Me.SplitAndSortPivots(pivots, nearestPivot, splitPlane)
        Dim pivotsA As New Queue(Of Pivot)(sides.Item1)
        Dim pivotsB As New Queue(Of Pivot)(sides.Item2)
        ' The first outer hole seeds side A, which sweeps toward maxAngle; the last outer hole
        ' seeds side B toward minAngle.
        Me.GenerateAlternatingFans(pivotsA, firstHole, pivotsB, lastHole, Me._parameters.MinAngle, Me._parameters.MaxAngle, Me._drillDirection, Me._pivotPlane.normal, Me._cancellationToken)
    End Sub

    ''' <summary>
    ''' Empty input yields two empty lists; otherwise both sides are sorted from the central pivot.
    ''' </summary>
    Private Function SplitAndSortPivots(ByVal allPivots As List(Of Pivot), ByVal intactPlane As Plane3) As Tuple(Of List(Of Pivot), List(Of Pivot))
        If (allPivots Is Nothing) OrElse (allPivots.Count = 0) Then
            Return New Tuple(Of List(Of Pivot), List(Of Pivot))(New List(Of Pivot), New List(Of Pivot))
        End If
        Return Me.SplitAndSortPivots(allPivots, Me._centralPivot, intactPlane)
    End Function

    ''' <summary>
    ''' Splits by the plane and sorts each side ascending by local distance from firstPivot, so
    ''' queues built from them dequeue nearest first. Item1 is the side where testPoint is False.
    ''' </summary>
    Private Function SplitAndSortPivots(ByVal allPivots As List(Of Pivot), ByVal firstPivot As Pivot, ByVal intactPlane As Plane3) As Tuple(Of List(Of Pivot), List(Of Pivot))
        Dim sides As Tuple(Of List(Of Pivot), List(Of Pivot)) = Me.SplitPivotsByPlane(allPivots, intactPlane)
        Dim sideA As List(Of Pivot) = sides.Item1
        Dim sideB As List(Of Pivot) = sides.Item2
        sideA.Sort(New Comparison(Of Pivot)(Function(p1 As Pivot, p2 As Pivot) Point2.DistanceBetween(firstPivot.LocalPoint, p1.LocalPoint).CompareTo(Point2.DistanceBetween(firstPivot.LocalPoint, p2.LocalPoint))))
        sideB.Sort(New Comparison(Of Pivot)(Function(p1 As Pivot, p2 As Pivot) Point2.DistanceBetween(firstPivot.LocalPoint, p1.LocalPoint).CompareTo(Point2.DistanceBetween(firstPivot.LocalPoint, p2.LocalPoint))))
        Return New Tuple(Of List(Of Pivot), List(Of Pivot))(sideA, sideB)
    End Function

    ''' <summary>
    ''' Fills the ring outward, one pivot from side A then one from side B per round, until both
    ''' queues are empty. Each fan starts at the angle of its side's outermost hole, the last hole
    ''' of the side's previous successful fan or else the seed hole, and keeps toe spacing from it;
    ''' A sweeps toward maxAngle, B toward minAngle. A pivot whose side has no reference hole is
    ''' dequeued without a fan, and an empty fan leaves the reference unchanged. Tasks are waited at
    ''' once, so fans run one after another.
    ''' </summary>
    Private Sub GenerateAlternatingFans(ByVal pivotsA As Queue(Of Pivot), ByVal holeA As Hole, ByVal pivotsB As Queue(Of Pivot), ByVal holeB As Hole, ByVal minAngle As Double, ByVal maxAngle As Double, ByVal drillDirection As Vector3, ByVal intactPlaneNormal As Vector3, ByVal cancelToken As CancellationToken)
        cancelToken.ThrowIfCancellationRequested()
        Dim lastHolesA As List(Of Hole) = Nothing
        Dim lastHolesB As List(Of Hole) = Nothing
        Do While pivotsA.Count > 0 OrElse pivotsB.Count > 0
            If pivotsA.Count > 0 Then
                Dim pivotA As Pivot = pivotsA.Dequeue
                Dim previousHoleA As Hole = Nothing
                If lastHolesA IsNot Nothing AndAlso lastHolesA.Count > 0 Then
                    previousHoleA = lastHolesA.Last
                Else
                    previousHoleA = holeA
                End If
                If previousHoleA IsNot Nothing Then
                    Dim startAngleA As Double = Me.GetHoleAngle(previousHoleA, drillDirection, intactPlaneNormal)
                    Dim taskA As Task(Of List(Of Hole)) = Me.StartFanTask(pivotA, previousHoleA, startAngleA, maxAngle, drillDirection, cancelToken)
                    Dim holesA As List(Of Hole) = taskA.Result
                    If taskA.IsFaulted Then
                        Throw taskA.Exception
                    End If
                    If holesA IsNot Nothing AndAlso holesA.Count > 0 Then
                        Me._holes.AddRange(holesA)
                        Dim pivotPointA As Point3 = pivotA.ToWorld
                        If Not Me._pivotPoints.Contains(pivotPointA) Then
                            Me._pivotPoints.Add(pivotPointA)
                        End If
                        lastHolesA = holesA
                    End If
                End If
            End If
            If pivotsB.Count > 0 Then
                Dim pivotB As Pivot = pivotsB.Dequeue
                Dim previousHoleB As Hole = Nothing
                If lastHolesB IsNot Nothing AndAlso lastHolesB.Count > 0 Then
                    previousHoleB = lastHolesB.Last
                Else
                    previousHoleB = holeB
                End If
                If previousHoleB IsNot Nothing Then
                    Dim startAngleB As Double = Me.GetHoleAngle(previousHoleB, drillDirection, intactPlaneNormal)
                    Dim taskB As Task(Of List(Of Hole)) = Me.StartFanTask(pivotB, previousHoleB, startAngleB, minAngle, drillDirection, cancelToken)
                    Dim holesB As List(Of Hole) = taskB.Result
                    If taskB.IsFaulted Then
                        Throw taskB.Exception
                    End If
                    If holesB IsNot Nothing AndAlso holesB.Count > 0 Then
                        Me._holes.AddRange(holesB)
                        Dim pivotPointB As Point3 = pivotB.ToWorld
                        If Not Me._pivotPoints.Contains(pivotPointB) Then
                            Me._pivotPoints.Add(pivotPointB)
                        End If
                        lastHolesB = holesB
                    End If
                End If
            End If
            cancelToken.ThrowIfCancellationRequested()
        Loop
    End Sub

#Region "Hole Generating Methods"

    ''' <summary>
    ''' Single-hole search. Steps from startAngle in the given direction, regenerating the hole at
    ''' each angle, until a valid hole at least minHoleLength long has toe spacing of at least
    ''' spacing from otherHole, or the previous angle passes endAngle by a quarter turn. Returns the
    ''' last hole tried, which may be Nothing or, when the angle limit ends the search, a hole still
    ''' closer than spacing.
    ''' </summary>
    Private Function FindNextHole(ByVal pivot As Pivot, ByVal otherHole As Hole, ByVal startAngle As Double, ByVal endAngle As Double, ByVal direction As Integer, ByVal deltaAngle As Double, ByVal spacing As Double, ByVal minHoleLength As Double) As Hole
        Dim collar As Point3 = pivot.ToWorld
        Dim nextHole As Hole = Nothing
        Dim toeSpacing As Double = Double.PositiveInfinity
        Dim previousAngle As Double = Double.NaN
        Dim nextAngle As Double = startAngle
        Dim angle As Double = nextAngle
        Dim searching As Boolean
        Do
            previousAngle = angle
            angle = nextAngle
            nextHole = Me.GenerateHole(Me.GetDrillLine(angle, collar), Me._parameters.HoleRadius, Me._maxLength, Me._parameters.IgnoreContacts, Me._parameters.ExtendToBreakthrough, Me._parameters.OffsetToContact, Me._parameters.UseTrueOffset)
            If Not Me.IsValidHole(nextHole, pivot) Then
                nextHole = Nothing
            End If
            Dim found As Boolean = nextHole IsNot Nothing
            If found Then
                If otherHole IsNot Nothing Then
                    toeSpacing = HoleExtensions.CalculateToeSpacing(nextHole, otherHole)
                End If
                ' Each valid hole resets the step to atan(0.5 / length), moving the toe about half
                ' a unit per step: a 10-unit hole gives about 0.05 rad. Invalid angles keep the
                ' previous step.
                deltaAngle = direction * Math.Atan(0.5 / nextHole.length)
                If nextHole.length < minHoleLength Then
                    nextHole = Nothing
                End If
            End If
            nextAngle = angle + deltaAngle
            ' The limit tests the previous angle, so one hole beyond the limit is still generated
            ' before the search stops.
            If direction * previousAngle < direction * endAngle + Math.PI / 2 Then
                searching = nextHole Is Nothing OrElse toeSpacing < spacing
            Else
                searching = False
            End If
        Loop While searching
        Return nextHole
    End Function

    ''' <summary>
    ''' Full fan that honours MaximumHoleCount.
    ''' </summary>
    Private Function GenerateFan(ByVal pivot As Pivot, ByVal firstEndAngle As Double, ByVal secondEndAngle As Double) As List(Of Hole)
        Return Me.GenerateFan(pivot, firstEndAngle, secondEndAngle, False)
    End Function

    ''' <summary>
    ''' Sweeps one side from angle 0 toward firstEndAngle with no reference, then the other side
    ''' from 0 toward secondEndAngle with the first side's first hole as spacing reference, so the
    ''' second side places no hole too close to it. Nothing when both sides are empty.
    ''' </summary>
    Private Function GenerateFan(ByVal pivot As Pivot, ByVal firstEndAngle As Double, ByVal secondEndAngle As Double, ByVal ignoreMaximumHoleCount As Boolean) As List(Of Hole)
        If pivot Is Nothing Then
            Return Nothing
        End If
        Dim firstHole As Hole = Nothing
        Dim holes As New List(Of Hole)
        Dim holesA As List(Of Hole) = Me.GenerateFanSide(pivot, Nothing, 0, firstEndAngle)
        If (holesA IsNot Nothing) AndAlso (holesA.Count > 0) Then
            firstHole = holesA.First
        End If
        Dim holesB As List(Of Hole) = Me.GenerateFanSide(pivot, firstHole, 0, secondEndAngle)
        If ((holesA Is Nothing) OrElse (holesA.Count = 0)) AndAlso ((holesB Is Nothing) OrElse (holesB.Count = 0)) Then
            Return Nothing
        End If
        ' Interleaving takes the first hole of side A, or of B if A has none, then odd slots from
        ' A and even slots from B. A maximum of 4 gives A0, A1, B0, A2; an exhausted queue leaves
        ' its slot empty, so fewer holes than the maximum can result.
        If Not ignoreMaximumHoleCount AndAlso (pivot.MaximumHoleCount > 0) Then
            If (holesA IsNot Nothing) AndAlso (holesA.Count > 0) Then
                holes.Add(holesA.First)
                holesA.RemoveAt(0)
            ElseIf (holesB IsNot Nothing) AndAlso (holesB.Count > 0) Then
                holes.Add(holesB.First)
                holesB.RemoveAt(0)
            End If
            Dim queueA As New Queue(Of Hole)(holesA)
            Dim queueB As New Queue(Of Hole)(holesB)
            Dim lastIndex As Integer = pivot.MaximumHoleCount - 1
            For i As Integer = 1 To lastIndex
                If (i Mod 2) = 0 Then
                    If queueB.Count > 0 Then
                        holes.Add(queueB.Dequeue)
                    End If
                ElseIf queueA.Count > 0 Then
                    holes.Add(queueA.Dequeue)
                End If
            Next
        Else
            ' Otherwise side A then side B, each limited only by GenerateFanSide's own per-pivot
            ' cap.
            If holesA IsNot Nothing Then
                holes.AddRange(holesA)
            End If
            If holesB IsNot Nothing Then
                holes.AddRange(holesB)
            End If
        End If
        Return holes
    End Function

    ''' <summary>
    ''' Core sweep placing successive holes from one pivot between startAngle and endAngle. Each
    ''' hole is searched by stepping the angle until it is long enough and its toe lies at least
    ''' Spacing from the previous hole, then refined by bisection toward the previous rejected
    ''' angle. The sweep stops at the end angle, on collar spacing at or below MinCollarSpacing, at
    ''' MaximumHoleCount, or on cancellation.
    ''' </summary>
    Private Function GenerateFanSide(ByVal pivot As Pivot, ByVal otherHole As Hole, ByVal startAngle As Double, ByVal endAngle As Double) As List(Of Hole)
        If pivot Is Nothing Then
            Return Nothing
        End If
        Dim previousHole As Hole = otherHole
        ' Direction is +1 when the end angle lies above the start, else -1; all angle comparisons
        ' are multiplied by it so one code path serves both ways. Example: start 0 and end -1.2
        ' give -1, and the end test then reads angle > -1.2.
        Dim direction As Integer = If(startAngle < endAngle, 1, -1)
        Dim lastAngle As Double = Double.NaN
        ' The first step is π/5000, about 0.00063 rad, until a hole length is known.
        Dim deltaAngle As Double = direction * Math.PI / 5000
        Dim nextAngle As Double = startAngle
        Dim angle As Double = nextAngle
        Dim currentHole As Hole = Nothing
        ' Spacings start infinite, so with no reference hole the first usable hole is accepted at
        ' once.
        Dim toeSpacing As Double = Double.PositiveInfinity
        Dim collarSpacing As Double = Double.PositiveInfinity
        Dim holes As New List(Of Hole)

        Do
            If Me._cancellationToken.IsCancellationRequested Then
                Return Nothing
            End If
            Dim searching As Boolean
            Do
                lastAngle = angle
                angle = nextAngle
                currentHole = Me.GenerateHole(Me.GetDrillLine(angle, pivot.ToWorld), Me._parameters.HoleRadius, Me._maxLength, Me._parameters.IgnoreContacts, Me._parameters.ExtendToBreakthrough, Me._parameters.OffsetToContact, Me._parameters.UseTrueOffset)
                If Not Me.IsValidHole(currentHole, pivot) Then
                    currentHole = Nothing
                End If
                If currentHole IsNot Nothing Then
                    If previousHole IsNot Nothing Then
                        toeSpacing = HoleExtensions.CalculateToeSpacing(currentHole, previousHole)
                        collarSpacing = HoleExtensions.CalculateCollarSpacing(currentHole, previousHole)
                    End If
                    ' The step becomes atan(0.5 / length), so longer holes are searched in finer
                    ' angle steps.
                    deltaAngle = direction * Math.Atan(0.5 / currentHole.length)
                    If currentHole.length < Me._parameters.MinHoleLength Then
                        currentHole = Nothing
                    End If
                End If
                nextAngle = angle + deltaAngle
                ' Searching continues while the previous angle is within a quarter turn past the
                ' end angle and either no usable hole exists or its toe is closer than Spacing.
                searching = direction * lastAngle < direction * endAngle + Math.PI / 2 AndAlso (currentHole Is Nothing OrElse toeSpacing < Me._parameters.Spacing)
            Loop While searching

            ' Cancellation returns Nothing rather than a partial list.
            Dim isCancelled As Boolean = Me._cancellationToken.IsCancellationRequested
            If isCancelled Then
                Return Nothing
            End If

            If currentHole IsNot Nothing Then
                ' Collar spacing at or below MinCollarSpacing ends this side with the holes kept
                ' so far.
                If collarSpacing > Me._parameters.MinCollarSpacing Then
                    ' Bisection between the last rejected angle and the accepted one: midpoints
                    ' giving a valid hole with toe spacing above Spacing become the new upper
                    ' bound and current hole, others the new lower bound, until the bracket is
                    ' narrower than the fixed threshold. This pulls the hole back to just past the
                    ' spacing limit instead of the coarse step. Skipped for a first hole without
                    ' reference.
                    If previousHole IsNot Nothing And Not Double.IsNaN(lastAngle) Then
                        Dim upperAngle As Double = angle
                        Do While Math.Abs(upperAngle - lastAngle) > 6.2831853071795862E-05
                            angle = 0.5 * (lastAngle + upperAngle)
                            Dim candidate As Hole = Me.GenerateHole(Me.GetDrillLine(angle, pivot.ToWorld), Me._parameters.HoleRadius, Me._maxLength, Me._parameters.IgnoreContacts, Me._parameters.ExtendToBreakthrough, Me._parameters.OffsetToContact, Me._parameters.UseTrueOffset)
                            If Not Me.IsValidHole(candidate, pivot) Then
                                candidate = Nothing
                            End If
                            If candidate IsNot Nothing AndAlso HoleExtensions.CalculateToeSpacing(candidate, previousHole) > Me._parameters.Spacing Then
                                currentHole = candidate
                                upperAngle = angle
                            Else
                                lastAngle = angle
                            End If
                        Loop
                        ' Collar spacing is refreshed because the refined hole may start nearer
                        ' the previous one.
                        collarSpacing = HoleExtensions.CalculateCollarSpacing(currentHole, previousHole)
                    End If
                    ' A refined hole failing either limit is neither kept nor ends the sweep; the
                    ' search resumes from nextAngle.
                    If currentHole.length >= Me._parameters.MinHoleLength AndAlso collarSpacing >= Me._parameters.MinCollarSpacing Then
                        ' Only holes strictly before the end angle are kept; after a kept hole the
                        ' step jumps to π/200 so the next search starts clear of it.
                        If direction * angle < direction * endAngle Then
                            holes.Add(currentHole)
                            deltaAngle = direction * Math.PI / 200
                            nextAngle = angle + deltaAngle
                            previousHole = currentHole
                        Else
                            ' A hole exactly at the end angle is kept only when it would be the
                            ' only one; reaching or passing the end returns.
                            If direction * angle = direction * endAngle AndAlso holes.Count = 0 Then
                                holes.Add(currentHole)
                            End If
                            Return holes
                        End If
                    End If
                Else
                    Return holes
                End If
            End If

            ' A positive MaximumHoleCount caps this side: with 3, the sweep returns once 3 holes
            ' are kept.
            If pivot.MaximumHoleCount > 0 AndAlso Not holes.Count < pivot.MaximumHoleCount Then
                Return holes
            End If
        Loop While direction * angle < direction * endAngle + Math.PI / 2
        Return holes
    End Function

#End Region

    ''' <summary>
    ''' Removes the last removeCount items; a count at or above the list size clears it, while zero,
    ''' a negative count or an empty list leaves it unchanged. Example: 5 items and a count of 2
    ''' removes items 4 and 5.
    ''' </summary>
    Private Sub RemoveLast(Of T)(ByRef list As List(Of T), ByVal removeCount As Integer)
        If list Is Nothing OrElse list.Count = 0 Then
            Return
        End If
        If Not removeCount > 0 Then
            Return
        End If
        If Not removeCount < list.Count Then
            list.Clear()
        Else
            list.RemoveRange(list.Count - removeCount, removeCount)
        End If
    End Sub

    ''' <summary>
    ''' A hole is valid here when both the hole and its pivot exist; every generated hole passes
    ''' this check before any spacing test.
    ''' </summary>
    Private Function IsValidHole(ByVal hole As Hole, ByVal pivot As Pivot) As Boolean
        Dim holeMissing As Boolean = hole Is Nothing
        If holeMissing Then
            Return False
        End If
        Dim pivotMissing As Boolean = pivot Is Nothing
        If pivotMissing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' False when the hole's first polyline segment intersects the first segment of any hole
    ''' already in _holes, or when an argument is missing; True while no holes exist yet.
    ''' </summary>
    Private Function IsNonIntersecting(ByVal hole As Hole, ByVal pivot As Pivot) As Boolean
        Dim holeMissing As Boolean = hole Is Nothing
        If holeMissing Then
            Return False
        End If
        If pivot Is Nothing Then
            Return False
        End If
        Dim segment As LineSegment = hole.Polyline.Segments.First
        If Me._holes.Count > 0 Then
            For Each existingHole As Hole In Me._holes
                If segment.intersects(existingHole.Polyline.Segments.First) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

End Class
End Namespace
