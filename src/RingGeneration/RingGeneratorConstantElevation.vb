' Builds a ring of drill holes from a pivoting region: parallel holes spaced along a drilling
' axis, with angled fans at the outer edges. GenearateRing sets the shared fields that the other
' methods read: parameters, plane, drill direction, axis extrema and axis increment. It then hands
' off to GenerateStandardRing, or to GenerateSlot when a slot is given. Both drill the inner
' parallel holes themselves and run GenerateHoles for the edge fans on background tasks.
' GenerateHoles calls SlidePivot to move each fan hole onto a pivot it passes through. Holes and
' pivots collect in the inherited _holes and _pivotPoints lists, which GenearateRing sorts,
' numbers and copies into the Ring.
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.NumericalMethods

Namespace RingGeneration
Public Class RingGeneratorConstantElevation
    Inherits RingGenerator

    ''' <summary>
    ''' Local frame at the reference point whose x axis is the drill direction crossed with the ring
    ''' normal; its XZ transform turns a point's x into a position along the interval.
    ''' </summary>
    Dim _CoordinatePlane As CoordinatePlane3
    ''' <summary>
    ''' Lower and upper bounds of the interval on the local x axis; they are set only when
    ''' UseInterval is on and are also used to clamp shifted pivots in GenerateHoles.
    ''' </summary>
    Dim _drillingAxisLimitMin As Double
    Dim _drillingAxisLimitMax As Double
    ''' <summary>
    ''' Vector from the first extremum to the second; its length is the axis length that slice
    ''' counts are divided from.
    ''' </summary>
    Dim _drillingAxis As Vector3
    ''' <summary>
    ''' Distance along the axis between neighbouring parallel holes, so that their perpendicular
    ''' spacing equals Spacing.
    ''' </summary>
    Dim _drillingAxisIncrement As Double
    ''' <summary>
    ''' Ends of the pivoting region along the drill direction, ordered so the axis points along
    ''' _orthogonalVector.
    ''' </summary>
    Dim _drillingAxisExtrema As Tuple(Of Point3, Point3)

    Sub New(ByVal voidMeshes As IEnumerable(Of Mesh),
            ByVal drillingVolumeMeshes As IEnumerable(Of Mesh),
            ByVal contactMeshes As IEnumerable(Of Mesh),
            ByVal drill As DrillRig)
        _voidMeshes = voidMeshes
        _drillingVolumeMeshes = drillingVolumeMeshes
        _contactMeshes = contactMeshes
        _Drill = drill
    End Sub

    ''' <summary>
    ''' Returns Nothing when a standard ring produces no holes; a slot ring is always returned and
    ''' is linked both ways to its slot.
    ''' </summary>
    Public Overrides Function GenearateRing(
            ByVal parameters As DrillingParameters,
            ByVal ringPlane As Plane3,
            ByVal referencePoint As Point3,
            ByVal drillDirection As Vector3,
            ByVal pivotingRegion As PivotingRegion2,
            ByVal pivotRegionIsDrift As Boolean,
            ByVal maxLength As Double,
            ByVal cancellationToken As Threading.CancellationToken,
            ByVal slot As Slot) As Ring

        _cancellationToken = cancellationToken

        _parameters = parameters
        _ringPlane = ringPlane
        _drillDirection = drillDirection

        Dim isSlot As Boolean = Not slot Is Nothing

        Dim ringObject As Ring

        If isSlot Then
            ' For a slot, holes are drilled against the slot's normal instead of the given
            ' direction.
            _drillDirection = -1 * slot.Coordinates.normal
        End If
        _pivotingRegion = pivotingRegion
        ' The hole length is capped by whichever of the parameter and the argument is smaller.
        _maxLength = Math.Min(_parameters.MaxHoleLength, maxLength)

        ringObject = New Ring($"Constant Elevation Spacing Ring {_parameters.Spacing.ToString} ({GlobalResources.String38}){Environment.NewLine}")
        ringObject.plane = _ringPlane

        ' This unit vector is perpendicular to both the ring normal and the drill direction, and
        ' it sets which end of the axis counts as the start.
        _orthogonalVector = _ringPlane.normal.crossProduct(_drillDirection).norm()

        Slice()

        If pivotRegionIsDrift Then
            ' Boundary segments are only collected for a drift pivot region, and they are passed
            ' to DrillHole in the offset search.
            _pivotingRegionBoundarySegments = _pivotingRegion.PlacementBoundary(_ringPlane).GetSegments()
        Else
            _pivotingRegionBoundarySegments = Nothing
        End If

        _drillingAxisExtrema = _pivotingRegion.FindExtremePoints(_drillDirection)
        _drillingAxis = _drillingAxisExtrema.Item2 - _drillingAxisExtrema.Item1

        ' test to see if the drilling axis displaces towards the toe direction
        ' if not reverse the extrema order
        Dim isReversed As Boolean = _drillingAxis.dotProduct(_orthogonalVector) < 0

        ' After the swap, Item1 is the end whose axis vector has a non-negative dot product with
        ' _orthogonalVector, and the later left/right and min/max logic depends on that.
        If isReversed Then
            _drillingAxisExtrema = New Tuple(Of Point3, Point3)(_drillingAxisExtrema.Item2, _drillingAxisExtrema.Item1) 'reverse the extrema
            _drillingAxis = _drillingAxisExtrema.Item2 - _drillingAxisExtrema.Item1
        End If

        ' This frame is built from the drillDirection argument, not from _drillDirection, so a
        ' slot's overridden direction does not affect it.
        _CoordinatePlane = New CoordinatePlane3(referencePoint, drillDirection.crossProduct(ringPlane.normal).norm(), drillDirection)

        If _parameters.UseInterval Then
            ' The interval is centred on IntervalOffset. For example, offset 5 and width 4 give
            ' limits 3 and 7.
            _drillingAxisLimitMin = _parameters.IntervalOffset - _parameters.IntervalWidth / 2
            _drillingAxisLimitMax = _parameters.IntervalOffset + _parameters.IntervalWidth / 2

            Dim point_min As Point3
            Dim point_max As Point3
            ' The extrema are moved into the local frame, their x values are adjusted against the
            ' interval limits, and they are moved back, so the axis length changes with them.
            point_min = _drillingAxisExtrema.Item1.transform(_CoordinatePlane.getXZTransform())
            point_max = _drillingAxisExtrema.Item2.transform(_CoordinatePlane.getXZTransform())
            ' The end's x is raised to at least the lower limit, and the start's x is lowered to
            ' at most the upper limit; y and z are kept.
            point_max = New Point3(Math.Max(_drillingAxisLimitMin, point_max.x), point_max.y, point_max.z)
            point_min = New Point3(Math.Min(_drillingAxisLimitMax, point_min.x), point_min.y, point_min.z)
            _drillingAxisExtrema = New Tuple(Of Point3, Point3)(point_min.transform(_CoordinatePlane.getInverseXZTransform()), point_max.transform(_CoordinatePlane.getInverseXZTransform()))
            _drillingAxis = _drillingAxisExtrema.Item2 - _drillingAxisExtrema.Item1
        End If

        ' The magnitude of this cross product is the sine of the angle between the drill direction
        ' and the axis. Dividing by it widens the step along a slanted axis: Spacing 3 at 30
        ' degrees gives a sine of 0.5 and an increment of 6.
        Dim axisFactor As Double = _drillDirection.crossProduct(_drillingAxis.norm()).magnitude()
        _drillingAxisIncrement = _parameters.Spacing / axisFactor

        _holes = New List(Of Hole)
        _pivotPoints = New List(Of Point3)

        If slot Is Nothing Then
            GenerateStandardRing()

            If _holes.Count = 0 Then
                Return Nothing
            End If
        Else
            GenerateSlot(slot)
            ringObject.Slot = slot
            slot.Ring = ringObject
        End If

        If Not _holes Is Nothing Then
            If _holes.Count > 0 Then
                ' Sorting also takes the slot into account, so the final order follows the pivot
                ' plane rather than the order the holes were generated in.
                _holes = _holes.SortHolesByPosition(pivotingRegion.PivotPlane, _drillDirection, ringObject.Slot)
            End If
        End If

        ' Hole ids are 1-based strings given in the sorted order.
        Dim cnt As Integer = 0
        For Each hole As Hole In _holes
            cnt += 1
            hole.Id = $"{cnt.ToString}"
            ringObject.Holes.Add(hole)
        Next

        ringObject.PivotPoints = _pivotPoints

        Return ringObject
    End Function

    ''' <summary>
    ''' Fills the holes on both sides of a slot whose own holes are already set. The min side comes
    ''' first, then slot.Index records how many holes precede the slot, then the max side. The
    ''' slot's own holes are not added to _holes.
    ''' </summary>
    Private Sub GenerateSlot(ByVal slot As Slot)

        If slot Is Nothing OrElse slot.Holes.Count = 0 Then
            Return
        End If

        Dim axisLine As New Line(_drillingAxisExtrema.Item1, _drillingAxisExtrema.Item2)
        Dim minPosition As Double = Double.PositiveInfinity
        Dim maxPosition As Double = Double.NegativeInfinity

        For Each slotHole As Hole In slot.Holes
            ' Each slot hole is projected onto the axis line, and the smallest and largest
            ' projections bound the slot along the axis.
            Dim position As Double = Line.getSkewComponents(axisLine, New LineSegment(slotHole.Collar, slotHole.Toe)).Item1
            minPosition = Math.Min(position, minPosition)
            maxPosition = Math.Max(position, maxPosition)
        Next

        ' This is the number of increments that fit between the start of the axis and the slot; it
        ' is 0 when parallel holes are off or the increment is too small.
        Dim sliceCount As Integer = If(_parameters.ParallelHoles AndAlso _drillingAxisIncrement > EPSILON, CInt(Math.Floor(minPosition / _drillingAxisIncrement)), 0)

        ' Each pass tries one count of parallel positions on the min side. If the edge fan yields
        ' nothing, the pass's pivots are rolled back and one fewer position is tried, down to 0.
        While sliceCount >= 0
            Dim currentDistance As Double = minPosition - sliceCount * _drillingAxisIncrement
            Dim pivotCount As Integer = _pivotPoints.Count
            ' The lambda reads sliceCount, which is not changed until edgeTask.Result has been
            ' awaited, so the task sees this pass's value. The fan runs from angle 0 to MinAngle
            ' at the outermost position.
            Dim edgeTask As Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)) = Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)).Factory.StartNew(Function() GenerateHoles(axisLine.getPointAt(minPosition - sliceCount * _drillingAxisIncrement), 0, _parameters.MinAngle), _cancellationToken)
            Dim innerHoles As New List(Of Hole)

            ' Inner parallel holes fill the positions strictly between the edge and the slot; the
            ' loop is empty when sliceCount is 0 or 1.
            For i As Integer = 1 To sliceCount - 1
                currentDistance += _drillingAxisIncrement
                Dim currentDrillLine As New Line(_drillingAxisExtrema.Item1 + currentDistance * _drillingAxis.norm(), _drillDirection)
                Dim currentPivot As Point3 = _pivotingRegion.FindNearestPivot(currentDrillLine)
                Dim currentHole As Hole = GenerateHole(
                    New Line(currentPivot, _drillDirection),
                    _parameters.HoleRadius,
                    _maxLength,
                    _parameters.IgnoreContacts,
                    _parameters.ExtendToBreakthrough,
                    _parameters.OffsetToContact,
                    _parameters.UseTrueOffset)

                If currentHole IsNot Nothing Then
                    innerHoles.Add(currentHole)
                    _pivotPoints.Add(currentPivot)
                End If
            Next

            Dim edgeResult As Tuple(Of List(Of Hole), List(Of Point3), Boolean) = edgeTask.Result
            _cancellationToken.ThrowIfCancellationRequested()

            If edgeResult IsNot Nothing AndAlso edgeResult.Item1.Count > 0 Then
                ' With sliceCount 0, the edge fan starts at the slot's own outermost position, so
                ' its first (angle 0) hole is dropped.
                If sliceCount = 0 Then
                    edgeResult.Item1.RemoveAt(0)
                End If
                ' Reversing puts the steepest fan hole first, so _holes runs outward-in toward the
                ' slot.
                edgeResult.Item1.Reverse()
                _holes.AddRange(edgeResult.Item1)
                _pivotPoints.AddRange(edgeResult.Item2)
                _holes.AddRange(innerHoles)
                Exit While
            End If

            ' Rolls back only the pivots this pass added, keeping those from earlier sides.
            _pivotPoints.RemoveRange(pivotCount, _pivotPoints.Count - pivotCount)
            sliceCount -= 1
        End While

        slot.Index = _holes.Count

        ' This counts the increments that fit between the slot's max position and the end of the
        ' axis. The max side mirrors the min side, but it uses MaxAngle and appends inner holes
        ' before the unreversed fan, so the order continues outward.
        sliceCount = If(_parameters.ParallelHoles AndAlso _drillingAxisIncrement > EPSILON, CInt(Math.Floor((_drillingAxis.magnitude() - maxPosition) / _drillingAxisIncrement)), 0)

        While sliceCount >= 0
            Dim currentDistance As Double = maxPosition
            Dim pivotCount As Integer = _pivotPoints.Count
            Dim edgeTask As Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)) = Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)).Factory.StartNew(Function() GenerateHoles(axisLine.getPointAt(maxPosition + sliceCount * _drillingAxisIncrement), 0, _parameters.MaxAngle), _cancellationToken)
            Dim innerHoles As New List(Of Hole)

            For i As Integer = 1 To sliceCount - 1
                currentDistance += _drillingAxisIncrement
                Dim currentDrillLine As New Line(_drillingAxisExtrema.Item1 + currentDistance * _drillingAxis.norm(), _drillDirection)
                Dim currentPivot As Point3 = _pivotingRegion.FindNearestPivot(currentDrillLine)
                Dim currentHole As Hole = GenerateHole(
                    New Line(currentPivot, _drillDirection),
                    _parameters.HoleRadius,
                    _maxLength,
                    _parameters.IgnoreContacts,
                    _parameters.ExtendToBreakthrough,
                    _parameters.OffsetToContact,
                    _parameters.UseTrueOffset)

                If currentHole IsNot Nothing Then
                    innerHoles.Add(currentHole)
                    _pivotPoints.Add(currentPivot)
                End If
            Next

            Dim edgeResult As Tuple(Of List(Of Hole), List(Of Point3), Boolean) = edgeTask.Result
            _cancellationToken.ThrowIfCancellationRequested()

            If edgeResult IsNot Nothing AndAlso edgeResult.Item1.Count > 0 Then
                Dim removeFirst As Boolean = sliceCount = 0
                If removeFirst Then
                    edgeResult.Item1.RemoveAt(0)
                End If
                _holes.AddRange(innerHoles)
                _holes.AddRange(edgeResult.Item1)
                _pivotPoints.AddRange(edgeResult.Item2)
                Return
            End If

            _pivotPoints.RemoveRange(pivotCount, _pivotPoints.Count - pivotCount)
            sliceCount -= 1
        End While
    End Sub

    ''' <summary>
    ''' Centres a group of parallel holes on the axis with fans at both ends, shrinking the group
    ''' until a fan places. If that fails, it searches for a symmetric pair of holes at toe spacing,
    ''' and as a last resort it fans a single centre pivot.
    ''' </summary>
    Private Sub GenerateStandardRing()

        ' Adding EPSILON lets an axis that is an exact multiple of the increment count its last
        ' slice. For example, length 10 and increment 3 give 3 slices, which is 4 positions.
        Dim numSlices As Integer = If(_parameters.ParallelHoles AndAlso _drillingAxisIncrement > EPSILON, CInt(Math.Floor((_drillingAxis.magnitude() + EPSILON) / _drillingAxisIncrement)), 0)

        ' When the number of positions (numSlices + 1) has the same parity as DicingParameter, one
        ' slice is dropped. So DicingParameter 0 leaves an odd count and 1 leaves an even count: 4
        ' positions become 3 for 0 and stay 4 for 1.
        Dim isEven As Boolean = (_parameters.DicingParameter >= 0) And ((numSlices + 1) Mod 2 = _parameters.DicingParameter Mod 2)

        If isEven Then
            numSlices -= 1
        End If

        While numSlices >= 0
            Dim slicesWidth As Double = numSlices * _drillingAxisIncrement
            ' The leftover length is split evenly at both ends to centre the group. With length
            ' 10, increment 3 and numSlices 2, the width is 6, so the start is at 2, the end at 8
            ' and the inner hole at 5.
            Dim currentDistance As Double = (_drillingAxis.magnitude() - slicesWidth) / 2
            Dim startLine As New Line(_drillingAxisExtrema.Item1 + currentDistance * _drillingAxis.norm(), _drillDirection)
            Dim endLine As New Line(_drillingAxisExtrema.Item2 - currentDistance * _drillingAxis.norm(), _drillDirection)
            Dim startPivot As Point3 = _pivotingRegion.FindNearestPivot(startLine)
            Dim endPivot As Point3 = _pivotingRegion.FindNearestPivot(endLine)

            ' Both edge fans run on tasks while the inner holes are drilled on this thread; start
            ' fans toward MinAngle and end toward MaxAngle.
            Dim startTask As Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)) = Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)).Factory.StartNew(Function() GenerateHoles(startPivot, 0, _parameters.MinAngle), _cancellationToken)
            Dim endTask As Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)) = Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)).Factory.StartNew(Function() GenerateHoles(endPivot, 0, _parameters.MaxAngle), _cancellationToken)

            Dim innerHoles As New List(Of Hole)

            For i As Integer = 1 To numSlices - 1
                currentDistance += _drillingAxisIncrement
                Dim currentDrillLine As New Line(_drillingAxisExtrema.Item1 + currentDistance * _drillingAxis.norm(), _drillDirection)
                Dim currentPivot As Point3 = _pivotingRegion.FindNearestPivot(currentDrillLine)
                Dim currentHole As Hole = GenerateHole(
                    New Line(currentPivot, _drillDirection),
                    _parameters.HoleRadius,
                    _maxLength,
                    _parameters.IgnoreContacts,
                    _parameters.ExtendToBreakthrough,
                    _parameters.OffsetToContact,
                    _parameters.UseTrueOffset)

                If currentHole IsNot Nothing Then
                    innerHoles.Add(currentHole)
                    _pivotPoints.Add(currentPivot)
                End If
            Next

            _cancellationToken.ThrowIfCancellationRequested()

            Dim startResult As Tuple(Of List(Of Hole), List(Of Point3), Boolean) = startTask.Result
            Dim endResult As Tuple(Of List(Of Hole), List(Of Point3), Boolean) = endTask.Result

            Dim isPlaced As Boolean = False
            If startResult IsNot Nothing AndAlso endResult IsNot Nothing Then
                ' A layout is accepted when both fans returned, at least one ran to completion
                ' (Item3) and at least one produced holes. A single centre position is always
                ' accepted.
                If (startResult.Item3 OrElse endResult.Item3) AndAlso (startResult.Item1.Count > 0 OrElse endResult.Item1.Count > 0) Then
                    isPlaced = True
                End If
            End If
            If numSlices = 0 Then
                isPlaced = True
            End If

            If isPlaced AndAlso startResult IsNot Nothing Then
                _pivotPoints.AddRange(startResult.Item2)

                ' With numSlices 0, both fans start from the same centre pivot at angle 0, so an
                ' identical first direction in the end fan is removed as a duplicate.
                Dim singleSlice As Boolean? = numSlices = 0 AndAlso startResult?.Item1?.Any()

                If singleSlice AndAlso endResult?.Item1?.Any() Then
                    Dim sameFirstHole As Boolean = (startResult.Item1(0).Direction - endResult.Item1(0).Direction).magnitude() < 0.00000001
                    If sameFirstHole Then
                        endResult.Item1.RemoveAt(0)
                    End If
                End If

                ' Start holes are reversed so the list runs from the MinAngle edge, through the
                ' parallel holes, to the MaxAngle edge.
                startResult.Item1.Reverse()
                _holes.AddRange(startResult.Item1)
                _holes.AddRange(innerHoles)
                _holes.AddRange(endResult.Item1)
                _pivotPoints.AddRange(endResult.Item2)
                Exit While
            End If

            ' Steps down by one, and by one more if needed to keep the parity chosen by
            ' DicingParameter. Holes and pivots are cleared because inner pivots were already
            ' added.
            numSlices -= 1
            If (_parameters.DicingParameter >= 0) And ((numSlices + 1) Mod 2 = _parameters.DicingParameter Mod 2) Then
                numSlices -= 1
            End If
            _holes.Clear()
            _pivotPoints.Clear()
        End While

        ' numSlices ends at -1 when the parity skip steps past zero, as with an odd
        ' DicingParameter. The search then looks for two holes placed symmetrically about the axis
        ' midpoint whose toes are exactly Spacing apart.
        If numSlices = -1 Then
            For offset As Double = 0 To _parameters.Spacing Step 0.01
                ' The pivots sit offset/length either side of the axis fraction 0.5. For example,
                ' offset 1 on an axis of length 10 puts them at 0.4 and 0.6.
                Dim leftLine As New Line(_drillingAxisExtrema.Item1 + (0.5 - offset / _drillingAxis.magnitude()) * _drillingAxis, _drillDirection)
                Dim rightLine As New Line(_drillingAxisExtrema.Item1 + (0.5 + offset / _drillingAxis.magnitude()) * _drillingAxis, _drillDirection)
                Dim leftPivot As Point3 = _pivotingRegion.FindNearestPivot(leftLine)
                Dim rightPivot As Point3 = _pivotingRegion.FindNearestPivot(rightLine)
                Dim leftHole As Hole = Nothing
                Dim rightHole As Hole = Nothing

                ' The left hole is tilted by -theta and the right by +theta. The error is their
                ' toe spacing minus Spacing, or -Spacing if either hole cannot be drilled, and the
                ' closure leaves both holes in leftHole and rightHole.
                Dim toeSpacingError = Function(theta As Double) As Double
                                          leftHole = DrillHole(GetDrillLine(-theta, leftPivot), _parameters.HoleRadius, _ringPlane, _maxLength, _parameters.IgnoreContacts, _parameters.ExtendToBreakthrough, _parameters.OffsetToContact, _parameters.UseTrueOffset, _pivotingRegionBoundarySegments)
                                          rightHole = DrillHole(GetDrillLine(theta, rightPivot), _parameters.HoleRadius, _ringPlane, _maxLength, _parameters.IgnoreContacts, _parameters.ExtendToBreakthrough, _parameters.OffsetToContact, _parameters.UseTrueOffset, _pivotingRegionBoundarySegments)
                                          If leftHole Is Nothing OrElse rightHole Is Nothing Then
                                              Return -_parameters.Spacing
                                          End If
                                          Return leftHole.CalculateToeSpacing(rightHole) - _parameters.Spacing
                                      End Function

                Dim rootAngle As Double = Double.NaN
                Dim searchAngle As Double = 0.0015707963267948967
                ' The search widens the tilt in steps up to a quarter turn until the error turns
                ' positive, then bisects between 0 and that angle. If the error never turns
                ' positive, rootAngle stays NaN.
                Do
                    _cancellationToken.ThrowIfCancellationRequested()
                    If toeSpacingError.Invoke(searchAngle) > 0 Then
                        rootAngle = RootFinder.bisectionMethod(toeSpacingError, 0, searchAngle)
                        Exit Do
                    End If
                    searchAngle += 0.015707963267948967
                Loop While searchAngle <= Math.PI / 2

                If Double.IsNaN(rootAngle) Then
                    Continue For
                End If

                ' Re-invoking at the root refreshes leftHole and rightHole, which hold the last
                ' angle the bisection tried.
                toeSpacingError.Invoke(rootAngle)

                If leftHole Is Nothing OrElse rightHole Is Nothing Then
                    Continue For
                End If

                Dim collarTooClose As Boolean = leftHole.CalculateCollarSpacing(rightHole) < _parameters.MinCollarSpacing
                If collarTooClose Then
                    Continue For
                End If

                ' Each fan continues from the root tilt outward, the left one toward MinAngle and
                ' the right one toward MaxAngle.
                Dim leftTask As Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)) = Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)).Factory.StartNew(Function() GenerateHoles(leftPivot, -rootAngle, _parameters.MinAngle), _cancellationToken)
                Dim rightTask As Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)) = Task(Of Tuple(Of List(Of Hole), List(Of Point3), Boolean)).Factory.StartNew(Function() GenerateHoles(rightPivot, rootAngle, _parameters.MaxAngle), _cancellationToken)
                Dim leftResult As Tuple(Of List(Of Hole), List(Of Point3), Boolean) = leftTask.Result
                Dim rightResult As Tuple(Of List(Of Hole), List(Of Point3), Boolean) = rightTask.Result
                _cancellationToken.ThrowIfCancellationRequested()

                If leftResult?.Item1?.Any() OrElse rightResult?.Item1?.Any() Then
                    _pivotPoints.AddRange(leftResult.Item2)
                    leftResult.Item1.Reverse()
                    _holes.AddRange(leftResult.Item1)
                    _holes.AddRange(rightResult.Item1)
                    _pivotPoints.AddRange(rightResult.Item2)
                    Exit For
                End If
            Next
        End If

        If _holes.Count = 0 Then
            Dim centerLine As New Line(Point3.midpoint(_drillingAxisExtrema.Item1, _drillingAxisExtrema.Item2), _drillDirection)
            Dim centerPivot As Point3 = _pivotingRegion.FindNearestPivot(centerLine)
            ' The centre pivot gets a single fan across the whole angle range; DicingParameter 1
            ' runs it from MaxAngle down to MinAngle.
            Dim centerResult As Tuple(Of List(Of Hole), List(Of Point3), Boolean) = If(_parameters.DicingParameter = 1,
                GenerateHoles(centerPivot, _parameters.MaxAngle, _parameters.MinAngle),
                GenerateHoles(centerPivot, _parameters.MinAngle, _parameters.MaxAngle))

            If centerResult?.Item1?.Any() Then
                _holes.AddRange(centerResult.Item1)
                _pivotPoints.AddRange(centerResult.Item2)
            End If
        End If

        If _holes.Count = 0 Then
            Return
        End If

        ' This records the number of parallel positions used, which is 0 or less when the offset
        ' search or centre fallback placed the holes.
        _dicingParameter = numSlices + 1
    End Sub

    ''' <summary>
    ''' Sweeps holes from startAngle toward endAngle about a pivot, accepting each hole whose toe is
    ''' at least Spacing from the last one. It returns Nothing on cancellation, and otherwise the
    ''' holes and pivots plus a flag that is False when sliding or collar shifting gave up.
    ''' </summary>
    Private Function GenerateHoles(ByVal pivot As Point3, ByVal startAngle As Double, ByVal endAngle As Double) As Tuple(Of List(Of Hole), List(Of Point3), Boolean)

        Dim holes As New List(Of Hole)
        Dim pivots As New List(Of Point3)

        If startAngle = endAngle Then
            Dim singleHole As Hole = GenerateHole(GetDrillLine(startAngle, pivot), _parameters.HoleRadius, _maxLength, _parameters.IgnoreContacts, _parameters.ExtendToBreakthrough, _parameters.OffsetToContact, _parameters.UseTrueOffset)
            If singleHole IsNot Nothing Then
                holes.Add(singleHole)
                pivots.Add(pivot)
            End If
            Return New Tuple(Of List(Of Hole), List(Of Point3), Boolean)(holes, pivots, True)
        End If

        Dim currentHole As Hole = Nothing
        Dim previousHole As Hole = Nothing
        Dim toeSpacing As Double = Double.PositiveInfinity
        Dim collarSpacing As Double = Double.PositiveInfinity
        Dim previousAngle As Double = Double.NaN
        ' The sign lets one loop sweep in either angle direction by comparing direction * angle.
        Dim direction As Integer = If(startAngle < endAngle, 1, -1)
        Dim angleStep As Double = direction * Math.PI / 5000
        Dim nextAngle As Double = startAngle
        Dim angle As Double = nextAngle
        Dim collarShift As Double = 0.1
        Dim currentPivot As Point3 = pivot

        Do
            Dim lastAngle As Double = angle

            If _cancellationToken.IsCancellationRequested Then
                Return Nothing
            End If

            Do
                previousAngle = angle
                angle = nextAngle
                ' The first accepted hole has no previous hole, so toeSpacing stays infinite and
                ' the inner loop stops at the first drillable angle.
                currentHole = GenerateHole(GetDrillLine(angle, currentPivot), _parameters.HoleRadius, _maxLength, _parameters.IgnoreContacts, _parameters.ExtendToBreakthrough, _parameters.OffsetToContact, _parameters.UseTrueOffset)
                If currentHole IsNot Nothing Then
                    If previousHole IsNot Nothing Then
                        toeSpacing = currentHole.CalculateToeSpacing(previousHole)
                        collarSpacing = currentHole.CalculateCollarSpacing(previousHole)
                    End If
                    ' The step is set so the toe moves about 0.5 units at the current length. For
                    ' example, a 20-unit hole gives atan(0.025), about 0.025 rad.
                    angleStep = direction * Math.Atan(0.5 / currentHole.length)
                    If currentHole.length < _parameters.MinHoleLength Then
                        currentHole = Nothing
                    End If
                End If
                nextAngle = angle + angleStep
            Loop While direction * previousAngle < direction * endAngle + Math.PI / 2 AndAlso (currentHole Is Nothing OrElse toeSpacing < _parameters.Spacing)

            If currentHole Is Nothing Then
                ' Running out of angles without a hole counts as normal completion.
                Return New Tuple(Of List(Of Hole), List(Of Point3), Boolean)(holes, pivots, True)
            End If

            If collarSpacing > _parameters.MinCollarSpacing Then
                If previousHole IsNot Nothing And Not Double.IsNaN(previousAngle) Then
                    Dim upperAngle As Double = angle
                    ' Bisects between the last rejected angle and the accepted one to find, within
                    ' a fine tolerance, the smallest angle whose toe spacing exceeds Spacing.
                    While Math.Abs(upperAngle - previousAngle) > 0.00006283185307179586
                        angle = 0.5 * (previousAngle + upperAngle)
                        Dim testHole As Hole = GenerateHole(GetDrillLine(angle, currentPivot), _parameters.HoleRadius, _maxLength, _parameters.IgnoreContacts, _parameters.ExtendToBreakthrough, _parameters.OffsetToContact, _parameters.UseTrueOffset)
                        If testHole IsNot Nothing AndAlso testHole.CalculateToeSpacing(previousHole) > _parameters.Spacing Then
                            currentHole = testHole
                            upperAngle = angle
                        Else
                            previousAngle = angle
                        End If
                    End While
                    collarSpacing = currentHole.CalculateCollarSpacing(previousHole)
                End If

                If currentHole.length >= _parameters.MinHoleLength AndAlso collarSpacing >= _parameters.MinCollarSpacing Then
                    ' A hole found beyond endAngle ends the sweep without being added.
                    If direction * angle < direction * endAngle Then
                        angleStep = direction * Math.PI / 200
                        nextAngle = angle + angleStep
                        previousHole = currentHole
                        ' The accepted hole is re-seated on the pivot nearest its segment and slid
                        ' until it passes through a pivot. A failed slide stops the fan with flag
                        ' False.
                        Dim holePivot As Point3 = _pivotingRegion.FindNearestPivot(New LineSegment(currentHole.Collar, currentHole.Toe))
                        Dim slideResult As Tuple(Of Boolean, Hole, Point3) = SlidePivot(holePivot, currentHole)
                        If Not slideResult.Item1 Then
                            Return New Tuple(Of List(Of Hole), List(Of Point3), Boolean)(holes, pivots, False)
                        End If
                        currentHole = slideResult.Item2
                        currentPivot = slideResult.Item3
                        If currentHole IsNot Nothing AndAlso _parameters IsNot Nothing AndAlso currentHole.length >= _parameters.MinHoleLength Then
                            holes.Add(currentHole)
                            ' The pivot is recorded only once when several holes share it.
                            If Not pivots.Contains(currentPivot) Then
                                pivots.Add(currentPivot)
                            End If
                        End If
                    Else
                        Exit Do
                    End If
                End If
            End If

            ' When collars are too close, the outer pass is retried from its starting angle with
            ' the pivot pushed away from the previous collar. The push is collarShift times the
            ' shortfall, so MinCollarSpacing 1 with spacing 0.6 and collarShift 0.1 moves it 0.04.
            If collarSpacing < _parameters.MinCollarSpacing Then
                ' collarShift grows by 0.1 per retry, so the fan gives up after about forty
                ' consecutive retries.
                If collarShift > 4 Then
                    Return New Tuple(Of List(Of Hole), List(Of Point3), Boolean)(holes, pivots, False)
                End If
                nextAngle = lastAngle
                angle = lastAngle
                angleStep = direction * Math.PI / 200
                Dim collarOffset As Vector3 = currentHole.Collar - previousHole.Collar
                Dim shiftedLine As Line = GetDrillLine(nextAngle, currentHole.Collar + collarShift * (_parameters.MinCollarSpacing - collarSpacing) * collarOffset.norm())
                collarShift += 0.1
                currentPivot = _pivotingRegion.FindNearestPivot(shiftedLine)
                If currentPivot Is Nothing Then
                    Exit Do
                End If
                ' The shifted pivot is clamped to the interval in the local frame and re-snapped
                ' to the region; if the snapped pivot falls outside the interval, the fan stops
                ' with flag False.
                If _parameters.UseInterval Then
                    Dim localPivot As Point3 = currentPivot.transform(_CoordinatePlane.getXZTransform())
                    Dim clampedX As Double = Math.Min(_drillingAxisLimitMax, Math.Max(_drillingAxisLimitMin, localPivot.x))
                    localPivot = New Point3(clampedX, localPivot.y, localPivot.z)
                    shiftedLine = GetDrillLine(nextAngle, localPivot.transform(_CoordinatePlane.getInverseXZTransform()))
                    currentPivot = _pivotingRegion.FindNearestPivot(shiftedLine)
                    localPivot = currentPivot.transform(_CoordinatePlane.getXZTransform())
                    If localPivot.x < _drillingAxisLimitMin Or localPivot.x > _drillingAxisLimitMax Then
                        Return New Tuple(Of List(Of Hole), List(Of Point3), Boolean)(holes, pivots, False)
                    End If
                End If
            Else
                ' The shift factor restarts once collar spacing is satisfied.
                collarShift = 0.1
            End If
        Loop While direction * angle < direction * endAngle + Math.PI / 2

        Return New Tuple(Of List(Of Hole), List(Of Point3), Boolean)(holes, pivots, True)
    End Function

    ''' <summary>
    ''' Returns a flag, a hole and its pivot. The hole is kept unchanged if it already passes within
    ''' 0.0001 of the pivot; otherwise the pivot is walked until a line from it to the same toe
    ''' passes through a region pivot.
    ''' </summary>
    Private Function SlidePivot(ByVal pivot As Point3, ByVal sourceHole As Hole) As Tuple(Of Boolean, Hole, Point3)

        Dim holeLine As Polyline = sourceHole.Polyline
        If Not holeLine.CalculateContinuousDistance(pivot) > 0.0001 Then
            Return New Tuple(Of Boolean, Hole, Point3)(True, sourceHole, pivot)
        End If

        Dim extrema As Tuple(Of Point3, Point3) = _drillingAxisExtrema
        ' The walk heads toward the farther axis end, so it moves across the region rather than
        ' off its near end.
        Dim farthestPoint As Point3 = If(Point3.distanceBetween(pivot, extrema.Item1) >= Point3.distanceBetween(pivot, extrema.Item2), extrema.Item1, extrema.Item2)
        Dim slideDirection As Vector3 = (farthestPoint - pivot).norm()
        Dim currentPoint As Point3 = New Point3(pivot.toDoubles())
        Dim slideLine As Line = New Line(currentPoint + 0.01 * slideDirection, sourceHole.Toe)
        Dim nearestPivot As Point3 = _pivotingRegion.FindNearestPivot(slideLine)
        Dim iterations As Integer = 1

        ' Each step restarts 0.01 past the latest snapped pivot and aims at the original toe,
        ' stopping when the snapped pivot lies within 0.05 of that line. Reaching 200 steps counts
        ' as failure.
        While Line.getDistance(nearestPivot, slideLine) > 0.05 AndAlso iterations < 200
            currentPoint = nearestPivot
            slideLine = New Line(currentPoint + 0.01 * slideDirection, sourceHole.Toe)
            nearestPivot = _pivotingRegion.FindNearestPivot(slideLine)
            iterations += 1
        End While

        If Not iterations < 200 Then
            Return New Tuple(Of Boolean, Hole, Point3)(False, sourceHole, pivot)
        End If

        ' The replacement hole keeps the source hole's toe but is redrilled from the found pivot;
        ' if it cannot be drilled, the original hole and pivot are returned with False.
        Dim newDrillLine As New Line(nearestPivot, sourceHole.Toe)
        Dim newHole As Hole = GenerateHole(newDrillLine, _parameters.HoleRadius, _maxLength, _parameters.IgnoreContacts, _parameters.ExtendToBreakthrough, _parameters.OffsetToContact, _parameters.UseTrueOffset)
        If newHole Is Nothing Then
            Return New Tuple(Of Boolean, Hole, Point3)(False, sourceHole, pivot)
        End If

        Return New Tuple(Of Boolean, Hole, Point3)(True, newHole, nearestPivot)
    End Function
End Class
End Namespace
