' Builds drill holes inside a ring plane by slicing void, drilling-volume and contact meshes with
' that plane and intersecting each candidate hole line with the resulting segments. Slice fills
' the three segment caches together, and they stay valid only for the current _ringPlane.
' DrillHole, FindCollar and GenerateSlice reslice only when no plane is cached or the cached one
' does not fit, while RegenerateSlice always reslices. GenerateHole turns crossing positions along
' the line into a collar at the first void crossing and an end point bounded by stope limits,
' maxLength and contacts. Create picks the concrete subclass, which implements GenearateRing on
' top of this shared state.
Imports System.Threading
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry

Namespace RingGeneration
Public MustInherit Class RingGenerator
	''' <summary>
	''' Tolerance used when comparing contact positions with the farthest stope limit and contact
	''' distances with offsetToContact.
	''' </summary>
	Protected Const EPSILON As Double = 1 / 10000000
	Protected _voidMeshes As IEnumerable(Of Mesh)
	Protected _drillingVolumeMeshes As IEnumerable(Of Mesh)
	Protected _contactMeshes As IEnumerable(Of Mesh)

	''' <summary>
	''' Incremented once per GenerateHole call, including calls that return Nothing.
	''' </summary>
	Protected _holeCount As Integer
	Protected _orthogonalVector As Vector3
	Protected _drillDirection As Vector3
	Protected _ringPlane As Plane3

	Protected _parameters As DrillingParameters
	''' <summary>
	''' The segment lists are filled only by Slice and describe the meshes cut by _ringPlane.
	''' </summary>
	Protected _voidSegments As List(Of LineSegment)
	Protected _StopeLimitSegments As List(Of LineSegment)
	Protected _contactSegments As List(Of LineSegment)

	Protected _pivotingRegion As PivotingRegion2

	Protected _dicingParameter As Integer

	Protected _maxLength As Double

	Protected _cancellationToken As CancellationToken

	Protected _holes As List(Of Hole)

	Protected _pivotPoints As List(Of Point3)

	''' <summary>
	''' Replaced on every DrillHole call, so passing Nothing clears the boundary used by earlier
	''' holes.
	''' </summary>
	Protected _pivotingRegionBoundarySegments As IEnumerable(Of LineSegment)

	Protected _Drill As DrillRig
	''' <summary>
	''' When true and the drilling volume crosses the plane, GenerateHole returns Nothing for lines
	''' that meet no stope-limit segment.
	''' </summary>
	Property StopDrillingIfOutsideStopeLimit As Boolean

	Public MustOverride Function GenearateRing(parameters As DrillingParameters, ringPlane As Plane3, referencePoint As Point3, drillDirection As Vector3, pivotingRegion As PivotingRegion2, pivotRegionIsDrift As Boolean, maxLength As Double, cancellationToken As CancellationToken, slot As Slot) As Ring

	ReadOnly Property DicingParameter As Integer
		Get
			Return _dicingParameter
		End Get
	End Property
	ReadOnly Property VoidSegments As List(Of LineSegment)
		Get
			Return _voidSegments
		End Get
	End Property

	Public Function [MeshesValid](projectVoidMeshes As IEnumerable(Of Mesh), projectContactMeshes As IEnumerable(Of Mesh), projectDrillingVolumeMeshes As IEnumerable(Of Mesh)) As Boolean
		Return Me.VoidMeshesValid(projectVoidMeshes) AndAlso Me.contactMeshesValid(projectContactMeshes) AndAlso Me.drillingVolumeMeshesValid(projectDrillingVolumeMeshes)
	End Function

	Public Function VoidMeshesValid(projectVoidMeshes As IEnumerable(Of Mesh)) As Boolean
		' Matching counts plus a full intersection means the same set of meshes, e.g. cached {A,B}
		' against {A,C} gives 2 = 2 but an intersection of 1, so the result is False.
		Return Me._voidMeshes.Count = projectVoidMeshes.Count AndAlso Me._voidMeshes.Intersect(projectVoidMeshes).Count = projectVoidMeshes.Count
	End Function

	Public Function contactMeshesValid(projectContactMeshes As IEnumerable(Of Mesh)) As Boolean
		Return Me._contactMeshes.Count = projectContactMeshes.Count AndAlso Me._contactMeshes.Intersect(projectContactMeshes).Count = projectContactMeshes.Count
	End Function

	Public Function drillingVolumeMeshesValid(projectDrillingVolumeMeshes As IEnumerable(Of Mesh)) As Boolean
		Return Me._drillingVolumeMeshes.Count = projectDrillingVolumeMeshes.Count AndAlso Me._drillingVolumeMeshes.Intersect(projectDrillingVolumeMeshes).Count = projectDrillingVolumeMeshes.Count
	End Function

	''' <summary>
	''' Only the first call has an effect; later planes are ignored until RegenerateSlice is used.
	''' </summary>
	Public Sub GenerateSlice(plane As Plane3)
		If Me._ringPlane Is Nothing Then
			Me._ringPlane = plane
			Me.Slice()
		End If
	End Sub

	Public Sub RegenerateSlice(plane As Plane3)
		Me._ringPlane = plane
		Me.Slice()
	End Sub

	Public Function DrillHole(line As Line, radius As Double, plane As Plane3, maxLength As Double, ignoreContacts As Boolean, extendToBreakthrough As Boolean, offsetToContact As Double, useTrueOffset As Boolean, manualDriftBoundary As IEnumerable(Of LineSegment)) As Hole
		_pivotingRegionBoundarySegments = manualDriftBoundary

		' Reslicing is skipped when the cached plane already contains the line, so holes in one
		' ring reuse the same segments.
		If (Me._ringPlane Is Nothing OrElse Not Me._ringPlane.Contains(line)) Then
			Me._ringPlane = plane
			Me.Slice()
		End If

		Return Me.GenerateHole(line, radius, maxLength, ignoreContacts, extendToBreakthrough, offsetToContact, useTrueOffset)
	End Function

	Public Function DrillHole(line As Line, radius As Double, plane As Plane3, maxLengthForDrill As Double, parameters As DrillingParameters, manualDriftBoundary As IEnumerable(Of LineSegment)) As Hole
		' The tighter length wins, e.g. MaxHoleLength 30 and maxLengthForDrill 25 give 25.
		Return DrillHole(line, radius, plane, Math.Min(parameters.MaxHoleLength, maxLengthForDrill), parameters.IgnoreContacts, parameters.ExtendToBreakthrough, parameters.OffsetToContact, parameters.UseTrueOffset, manualDriftBoundary)
	End Function

	Protected Sub Slice()
		' The three slices run as concurrent tasks that all read _ringPlane, so it must be set
		' before Slice; each Result blocks until its task finishes.
		Dim drillPositionsForVoids As Task(Of List(Of LineSegment)) = Task(Of List(Of LineSegment)).Factory.StartNew(New Func(Of List(Of LineSegment))(AddressOf Me.getSegmentsForVoid))
		Dim drillingVolumeSegmentsTask As Task(Of List(Of LineSegment)) = Task(Of List(Of LineSegment)).Factory.StartNew(New Func(Of List(Of LineSegment))(AddressOf getSegmentsForStopeLimitOrDrillingVolume))
		Dim contactsForDrillHoles As Task(Of List(Of LineSegment)) = Task(Of List(Of LineSegment)).Factory.StartNew(New Func(Of List(Of LineSegment))(AddressOf getSegmentsForContacts))

		Me._StopeLimitSegments = drillingVolumeSegmentsTask.Result
		Me._contactSegments = contactsForDrillHoles.Result

		Me._voidSegments = drillPositionsForVoids.Result
	End Sub

	Protected Function GetDrillLine(theta As Double, pivot As Point3) As Line
		' theta = 0 points along _drillDirection and theta = π/2 along _orthogonalVector, so theta
		' sweeps the fan of holes about the pivot.
		Dim direction As Vector3 = Math.Sin(theta) * _orthogonalVector + Math.Cos(theta) * _drillDirection
		Return New Line(pivot, direction)
	End Function

	Protected Function Distance(point As Point3, segments As IEnumerable(Of LineSegment)) As Double
		' With no segments the result stays positive infinity.
		Dim minDistance As Double = Double.PositiveInfinity
		For Each segment As LineSegment In segments
			Dim segmentDistance As Double = LineSegment.distance(segment, point)
			minDistance = Math.Min(segmentDistance, minDistance)
		Next
		Return minDistance
	End Function

	Protected Function GetAllSegmentsWithin(distance As Double, point As Point3, segments As IEnumerable(Of LineSegment)) As List(Of LineSegment)
		Dim lineSegments As New List(Of LineSegment)()
		For Each segment As LineSegment In segments
			Dim segmentDistance As Double = LineSegment.distance(segment, point)
			If segmentDistance <= distance Then lineSegments.Add(segment)
		Next
		Return lineSegments
	End Function

	Protected Function GenerateHole(line As Line, radius As Double, maxLength As Double, ignoreContacts As Boolean, extendToBreakthrough As Boolean, offsetToContact As Double, useTrueOffset As Boolean) As Hole
		Dim voids As SortedSet(Of Double)
		Dim boundaryOffset As Integer
		Dim collar As Double
		Dim stopeLimits As SortedSet(Of Double)
		Dim contacts As SortedSet(Of Double)
		Dim holeEnd As Double
		Dim contactIndex As Integer
		Dim breakthrough As Boolean
		Dim parity As Integer
		Dim endsInVoid As Boolean
		Dim limit As Double
		Dim holeValid As Boolean
		Dim message As String

		_holeCount += 1
		' Void crossings come back as sorted positions along the line; the smallest becomes the
		' collar.
		voids = LineSegment.getPositiveComponents(line, Me._voidSegments, False, 1 / 100000)
		boundaryOffset = 1
		If _pivotingRegionBoundarySegments IsNot Nothing Then
			' With a manual drift boundary, void crossings within boundaryOffset past the first
			' boundary crossing are dropped and that crossing becomes the collar, e.g. boundary
			' 2.0 with voids {1.5, 2.8, 3.5, 10} gives {2.0, 3.5, 10}.
			Dim boundary As SortedSet(Of Double) = LineSegment.getPositiveComponents(line, _pivotingRegionBoundarySegments, False, 1 / 100000)
			If boundary.Count > 0 Then
				Dim beyondBoundary As New SortedSet(Of Double)()
				For Each component As Double In voids
					If component > boundary(0) + boundaryOffset Then beyondBoundary.Add(component)
				Next
				voids = beyondBoundary
				voids.Add(boundary(0))
			End If
		End If

		collar = voids(0)
		stopeLimits = LineSegment.getPositiveComponents(line, _StopeLimitSegments, False, 1 / 100000)
		If _StopeLimitSegments.Count > 0 AndAlso StopDrillingIfOutsideStopeLimit Then
			If stopeLimits.Count = 0 Then
				Return Nothing
			End If
		End If

		contacts = Nothing
		If ignoreContacts Then
			contacts = New SortedSet(Of Double)()
		Else
			contacts = LineSegment.getPositiveComponents(line, Me._contactSegments, False, 1 / 100000)
			' Contacts past the stope limit or within 0.1 of a void crossing are removed before
			' the end point is chosen.
			FilterContacts(contacts, voids, stopeLimits, 0.1)
		End If

		holeEnd = Double.PositiveInfinity
		contactIndex = 0
		If contacts.Count <> 0 Then
			' Skips contacts that lie before the first void crossing, so contactIndex points at
			' the first contact after the collar.
			While contacts(contactIndex) < voids.Min AndAlso contactIndex < contacts.Count
				contactIndex += 1
			End While
		End If
		breakthrough = False
		' An odd contact count gives parity 0 and an even count gives 1, which sets which contact
		' indices GenerateHole treats as points to end the hole against.
		parity = (contacts.Count + 1) Mod 2
		endsInVoid = voids.Count > 0

		' The infinity sentinel guarantees voids(1) exists; without a further void crossing the
		' limit is unbounded until stope limits or maxLength cap it.
		If voids.Count = 0 Then voids.Add(collar)
		voids.Add(Double.PositiveInfinity)

		' Crossings within 1 unit of the collar are treated as part of the collar wall, e.g. {5.0,
		' 5.6, 20, ∞} yields limit 20; the sentinel is never removed.
		If voids.Count > 2 Then
			Dim closeComponents As New List(Of Double)()
			For index As Integer = 1 To voids.Count - 1
				Dim component As Double = voids(index)
				If component - collar <= 1 Then
					closeComponents.Add(component)
				End If
			Next
			If closeComponents.Count > 0 Then
				For Each component As Double In closeComponents
					voids.Remove(component)
				Next
			End If
		End If
		limit = voids(1)

		' If the next void lies past the farthest stope limit, the hole stops at that limit
		' instead, e.g. void 40 with stope max 25 gives limit 25 and no breakthrough.
		If stopeLimits.Count > 0 Then
			endsInVoid = voids(1) < stopeLimits.Max
			If Not endsInVoid Then limit = stopeLimits.Max
		End If

		' e.g. collar 2, limit 40 and maxLength 30 give limit 32, and a capped hole no longer ends
		' in a void.
		If limit - collar > maxLength Then
			limit = collar + maxLength
			endsInVoid = False
		End If

		' An odd number of contacts left after the collar marks the hole as valid before any
		' branch adjusts it.
		holeValid = (contacts.Count - contactIndex) Mod 2 = 1

		' Breakthrough into a void overrides every contact rule.
		If endsInVoid AndAlso extendToBreakthrough Then
			holeEnd = limit
			breakthrough = True
			holeValid = True
		ElseIf offsetToContact < 0 AndAlso contacts.Count > 0 Then
			Dim offsetIndex As Integer = contactIndex
			' When contactIndex has the wrong parity, the next contact is used, and the hole
			' counts as valid if the skipped contact lies before the limit.
			If Not (contactIndex Mod 2 = parity) Then
				offsetIndex += 1
				If offsetIndex < contacts.Count Then
					If contacts(offsetIndex - 1) < limit Then holeValid = True
				End If
			End If
			Dim pastLastContact As Boolean = offsetIndex >= contacts.Count

			If pastLastContact Then
				If Not holeValid Then Return Nothing
				holeEnd = limit
			Else
				If Not holeValid Then Return Nothing
				Dim contact As Double = contacts(offsetIndex)
				If useTrueOffset Then
					Dim angle As Double = LineSegment.getPositiveComponentsWithAngles(line, _contactSegments)(contact)
					' The offset is measured across the contact, so it is divided by the sine of
					' the crossing angle, e.g. -1 at 30° becomes -2 along the hole.
					Dim trueOffset As Double = offsetToContact / Math.Sin(angle)
					holeEnd = contact + trueOffset
				Else
					holeEnd = contact + offsetToContact
				End If
				If holeEnd > limit Then
					holeEnd = limit
					If endsInVoid Then breakthrough = True
				Else
					' An offset large enough to pull the end behind the collar rejects the hole.
					If holeEnd < collar Then Return Nothing
					breakthrough = False
					holeValid = True
				End If
			End If
		Else
			' Walks contacts before the limit; every later iteration overwrites holeEnd, so the
			' last contact before the limit decides the end.
			For index As Integer = contactIndex To contacts.Count - 1
				Dim contact As Double = contacts(index)
				If Not (contact < limit) Then Exit For

				If index Mod 2 = parity Then
					If useTrueOffset Then
						Dim angle As Double = LineSegment.getPositiveComponentsWithAngles(line, _contactSegments)(contact)
						Dim trueOffset As Double = offsetToContact / Math.Sin(angle)
						holeEnd = Math.Min(limit, contact + trueOffset)
					Else
						holeEnd = Math.Min(limit, contact + offsetToContact)
					End If

					Dim endPoint As Point3 = line.getPointAt(holeEnd)
					Dim tooCloseCount As Integer = 0
					Dim closestDistance As Double = Double.PositiveInfinity
					For Each segment As LineSegment In _contactSegments
						' Distances are rounded to four decimals and given an EPSILON margin so
						' that contacts lying exactly at the offset are not counted.
						Dim segmentDistance As Double = Math.Round(LineSegment.distance(segment, endPoint), 4)
						If segmentDistance + EPSILON < offsetToContact Then
							tooCloseCount += 1
							closestDistance = Math.Min(closestDistance, segmentDistance)
						End If
					Next
					If tooCloseCount >= 1 Then message = My.Resources.str_Some_line_segments_too_close

					breakthrough = False
					holeValid = True
				Else
					holeEnd = limit
					If endsInVoid Then breakthrough = True
				End If
			Next
		End If

		' No contact set an end, so the hole runs to the limit.
		If holeEnd = Double.PositiveInfinity Then
			holeEnd = limit
			If endsInVoid Then breakthrough = True
		End If
		' Reached only when the limit itself is unbounded; maxLength past the collar is used
		' instead.
		If holeEnd = Double.PositiveInfinity Then holeEnd = maxLength + collar
		If holeEnd - collar > maxLength Then
			holeEnd = maxLength + collar
		End If

		' Zero-length holes are rejected rather than built.
		If holeEnd = collar Then
			Return Nothing
		End If
		Return HoleFactory.NewStraightHole(String.Empty, line.getPointAt(collar), line.getPointAt(holeEnd), radius, breakthrough, String.Empty, False)
	End Function

	''' <summary>
	''' Uses the same reslice rule as DrillHole and returns Nothing when the line meets no void
	''' segment.
	''' </summary>
	Public Function FindCollar(hole_line As Line, ring_plane As Plane3) As Point3
		If _ringPlane Is Nothing OrElse Not _ringPlane.Contains(hole_line) Then
			_ringPlane = ring_plane
			Slice()
		End If

		Dim segments As SortedSet(Of Double) = LineSegment.getPositiveComponents(hole_line, _voidSegments, False, 1 / 100000)
		If segments Is Nothing OrElse segments.Count = 0 Then
			Return Nothing
		End If

		' Crossings within 1 unit of the first are dropped, but the first is kept, so the collar
		' is still the nearest void crossing.
		Dim collarStems As List(Of Double) = GetCollarStems(segments, 1)
		If collarStems.Count > 0 Then
			For Each stem As Double In collarStems
				segments.Remove(stem)
			Next
		End If

		Return hole_line.getPointAt(segments.First())
	End Function

	''' <summary>
	''' Only runs with more than two crossings, e.g. {3.0, 3.4, 8.0} with gap 1 returns [3.4].
	''' </summary>
	Private Function GetCollarStems(segments As SortedSet(Of Double), gap As Double) As List(Of Double)
		Dim collarStems As New List(Of Double)()
		If segments.Count > 2 Then
			For index As Integer = 1 To segments.Count - 1
				Dim segment As Double = segments(index)
				If segment - segments(0) <= gap Then
					collarStems.Add(segment)
				End If
			Next
		End If
		Return collarStems
	End Function

	''' <summary>
	''' Works on the sets in place; iterating from the end keeps lower indices stable while entries
	''' are removed.
	''' </summary>
	Private Sub FilterContacts(ByRef contacts As SortedSet(Of Double), ByRef voids As SortedSet(Of Double), ByRef stopeLimits As SortedSet(Of Double), Optional tolerance As Double = 0.1)
		If contacts Is Nothing OrElse contacts.Count = 0 Then Return

		For index As Integer = contacts.Count - 1 To 0 Step -1
			Dim contact As Double = contacts(index)

			Dim hasStopeLimits As Boolean
			If stopeLimits Is Nothing Then
				hasStopeLimits = False
			Else
				hasStopeLimits = stopeLimits.Count > 0
			End If

			' Contacts more than EPSILON beyond the farthest stope limit can never bound the hole.
			If hasStopeLimits AndAlso contact - stopeLimits.Max > EPSILON Then
				contacts.Remove(contact)
				Continue For
			End If

			If voids IsNot Nothing AndAlso voids.Count > 0 Then
				For Each voidComponent As Double In voids
					If Math.Abs(voidComponent - contact) < tolerance Then
						contacts.Remove(contact)
						Exit For
					End If
				Next
			End If
		Next
	End Sub

	''' <summary>
	''' The fixed-pivot generator is chosen only when the drill is present, UseFixedPivots is set
	''' and the pivot list is non-empty.
	''' </summary>
	Public Shared Function Create(voidMeshes As IEnumerable(Of Mesh), drillingVolumeMeshes As IEnumerable(Of Mesh), contactMeshes As IEnumerable(Of Mesh), drill As DrillRig) As RingGenerator
		Dim generator As RingGenerator
		If (drill IsNot Nothing AndAlso drill.UseFixedPivots AndAlso drill.FixedPivots IsNot Nothing AndAlso drill.FixedPivots.Count > 0) Then
			' If the drill is using fixed pivots, use these to generate holes
			generator = New RingGeneratorFixedPivots2(voidMeshes, drillingVolumeMeshes, contactMeshes, drill)
		Else
			generator = New RingGeneratorConstantElevation(voidMeshes, drillingVolumeMeshes, contactMeshes, drill)
		End If
		Return generator
	End Function

	''' <summary>
	''' These three readers run on Slice's worker tasks and each reads _ringPlane and one mesh
	''' collection.
	''' </summary>
	Private Function getSegmentsForVoid() As List(Of LineSegment)
		Return Mesh.getSegments(_ringPlane, _voidMeshes)
	End Function

	Private Function getSegmentsForStopeLimitOrDrillingVolume() As List(Of LineSegment)
		Return Mesh.getSegments(_ringPlane, _drillingVolumeMeshes)
	End Function

	Private Function getSegmentsForContacts() As List(Of LineSegment)
		Return Mesh.getSegments(_ringPlane, _contactMeshes)
	End Function

End Class
End Namespace
