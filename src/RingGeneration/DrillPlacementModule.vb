' Places a drill rig inside a drift by cutting the void meshes with a vertical section plane and
' searching that section for a floor and side walls. Pivot probes downwards for the floor and
' scans pivot heights just above it. At each height it measures how far the rig column can slide
' left and right, and it keeps the candidate whose pivot lies closest to the target plane.
' SetupDrill hands that result to the rig, which builds the pivoting region, and collision and
' CalculateBestPivotPoint supply the geometric tests behind the scan. Licensing is checked once,
' when the type is first used.
Imports System.ComponentModel
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry

Namespace RingGeneration
''' <summary>
''' Names the provider that LicenseManager.Validate in the shared constructor consults.
''' </summary>
<LicenseProvider(GetType(ModuleLicenseProvider))>
Public Class DrillPlacementModule
    ''' <summary>
    ''' Clearance subtracted from every measured wall distance, so the reach stops just short of the
    ''' wall.
    ''' </summary>
    Private Const Offset As Double = 0.001
    Private _drill As DrillRig
    ''' <summary>
    ''' Void geometry that every section is cut from; the alternate-drill overload hands this same
    ''' collection to a temporary module.
    ''' </summary>
    Protected _voidMeshes As IEnumerable(Of Mesh)
    Private _perpLine As Plane3
    Private _lastPlaneSetup As PivotingRegion2

    ''' <summary>
    ''' Runs once before the type is first used; if LicenseManager.Validate throws, the type cannot
    ''' be initialised and no instance can be created.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(DrillPlacementModule))
    End Sub

    Public Sub New(drill As DrillRig, voidMeshes As IEnumerable(Of Mesh))
        _drill = drill
        _voidMeshes = voidMeshes
    End Sub

    Public ReadOnly Property Drill As DrillRig
        Get
            Return _drill
        End Get
    End Property

    ''' <summary>
    ''' Returns the pivot position and the left and right reaches for one setup, trying up to nine
    ''' search points. Failures found on the first attempt throw DrillingException; most failures on
    ''' later attempts end the search or skip that attempt instead.
    ''' </summary>
    Private Function Pivot(plane As Plane3, MinimumLeftOffset As Double, MinimumRightOffset As Double, refPoint As Point3, azimuth As Double, forceDrillOriginAlignedRefPoint As Boolean) As DrillRigPlacementBoundary
        If refPoint Is Nothing Then Throw New DrillingException(ErrorMessages.str_Plane_does_not_intersect_reference)
        Dim searchPoint As Point3 = refPoint

        Dim vAzimuth As Vector3 = Vector3.CreateNormalVector(azimuth, 0)
        ' Horizontal direction across the drift, at right angles to the azimuth. The section plane
        ' at the search point contains both this and the vertical, so every test line lies in the
        ' section.
        Dim pivointDirection As Vector3 = vAzimuth.crossProduct(Vector3.Up).norm
        Dim pivointDirectionBack As Vector3 = -1 * pivointDirection
        ' The drill's own wall offsets act as a floor under the requested minimums.
        Dim leftoffset As Double = System.Math.Max(_drill.LeftWallOffset, MinimumLeftOffset)
        Dim rightOffset As Double = System.Math.Max(_drill.RightWallOffset, MinimumRightOffset)

        Dim bestDistance As Double = Double.PositiveInfinity
        Dim bestPivot As Point3 = Nothing
        Dim startMaxPivotHeightFromLeft As Double
        Dim startMaxPivotHeightFromRight As Double
        Dim bestLeft As Double
        Dim bestRight As Double
        Dim bestHeight As Double

        ' Attempt 0 is made at refPoint; each later attempt uses a search point moved towards the
        ' target plane.
        For attempt As Integer = 0 To 8
            'First find the drift floor below the search point
            Dim seg As List(Of LineSegment) = Mesh.getSegments(New Plane3(searchPoint, vAzimuth), _voidMeshes)
            Dim downLine As Line = New Line(searchPoint, Vector3.Down)
            Dim boundaries As SortedSet(Of Double) = LineSegment.getPositiveComponents(downLine, seg, False, 0.00001)
            If boundaries.Count = 0 Then
                If attempt = 0 Then Throw New DrillingException(ErrorMessages.str_Could_not_find_drift_floor)
                Exit For
            End If
            ' The nearest hit below the search point is the floor; stepping back 0.000001 along
            ' the down line keeps the point just above that surface.
            Dim fullRangeFloor As Point3 = downLine.getPointAt(boundaries.Min - 0.000001)
            Dim upperLimit As Point3 = fullRangeFloor + _drill.Height * Vector3.Up
            ' A full-height vertical segment that hits the section means the rig cannot stand
            ' here; this check throws on every attempt, not only the first.
            If collision(New LineSegment(fullRangeFloor, upperLimit), seg) Then
                Throw New DrillingException(ErrorMessages.str_The_drift_is_not_tall_enough_for_the)
            End If

            Dim noLeftWall As Boolean = False
            Dim noRightWall As Boolean = False
            Dim maxPivotWidth As Double = Double.NegativeInfinity

            'Now move up from the floor to find the pivoting height that gives the widest reach while keeping clear of the walls
            For progress As Double = 0 To 0.5 Step 0.01
                Dim testHeight As Point3 = fullRangeFloor + progress * Vector3.Up
                upperLimit = testHeight + _drill.Height * Vector3.Up

                boundaries = LineSegment.getPositiveComponents(New Line(testHeight, pivointDirectionBack), seg, False, 0.00001)
                If boundaries.Count = 0 Then
                    noLeftWall = True
                    Continue For
                End If
                Dim FurthestBackPtV1 As Double = boundaries.Min - Offset

                boundaries = LineSegment.getPositiveComponents(New Line(testHeight, pivointDirection), seg, False, 0.00001)
                If boundaries.Count = 0 Then
                    noRightWall = True
                    Continue For
                End If
                Dim FurthestPtV1 As Double = boundaries.Min - Offset

                ' CalculateBestPivotPoint returns at most 1, so neither reach can exceed its wall
                ' distance; once their sum is below the best width, this height cannot win and is
                ' skipped.
                If FurthestBackPtV1 + FurthestPtV1 < maxPivotWidth Then
                    Continue For
                End If

                Dim leftReach As Double = CalculateBestPivotPoint(testHeight, upperLimit, pivointDirectionBack, FurthestBackPtV1, seg) * FurthestBackPtV1
                Dim rightReach As Double = CalculateBestPivotPoint(testHeight, upperLimit, pivointDirection, FurthestPtV1, seg) * FurthestPtV1
                Dim totalReach As Double = leftReach + rightReach
                ' A higher pivot must earn its height, since each unit above the current best
                ' height costs two units of width; bestHeight starts at 0. Example: with a best
                ' width of 3.0 at 0.05, a candidate at 0.15 needs more than 3.2.
                Dim improved As Boolean = totalReach > maxPivotWidth + 2 * (progress - bestHeight)
                If improved Then
                    maxPivotWidth = totalReach
                    bestLeft = leftReach
                    bestRight = rightReach
                    bestHeight = progress
                End If
            Next progress

            ' No height found both walls. On attempt 0 this is reported as a missing left or right
            ' wall; on later attempts the search stops with the best result so far.
            If Double.IsNegativeInfinity(maxPivotWidth) Then
                If attempt > 0 Then Exit For
                If noLeftWall Then Throw New DrillingException(ErrorMessages.str_Could_not_find_left_wall_above_drift)
                If noRightWall Then Throw New DrillingException(ErrorMessages.str_Could_not_find_right_wall_above_drift)
            End If

            ' Rig width is checked first, then the combined offsets; a candidate failing either
            ' aborts only when it is the first.
            If maxPivotWidth < _drill.Width Then
                If attempt = 0 Then Throw New DrillingException(ErrorMessages.str_Drift_not_wide_enough_for_drill)
                Continue For
            End If
            If maxPivotWidth < leftoffset + rightOffset Then
                If attempt = 0 Then Throw New DrillingException(ErrorMessages.str_Offsets_do_not_allow_for_any_pivots)
                Continue For
            End If

            'Keep the setup whose pivot point is closest to the plane
            Dim pivotPoint As Point3 = fullRangeFloor + (bestHeight + _drill.PivotPointHeight) * Vector3.Up
            Dim distance As Double = plane.distanceTo(pivotPoint)
            If distance < bestDistance Then
                bestDistance = distance
                startMaxPivotHeightFromLeft = bestLeft
                startMaxPivotHeightFromRight = bestRight
                ' Stored at the scanned height without the pivot height, which is added back when
                ' the result is built.
                bestPivot = fullRangeFloor + bestHeight * Vector3.Up
                ' Within 0.001 of the plane counts as on it and ends the search.
                Dim onPlane As Boolean = distance < 0.001
                If onPlane Then Exit For
            End If

            ' For a near-horizontal plane (normal z above 0.95) the search point zigzags along the
            ' azimuth. Shifts of +0.1, -0.2, +0.3, -0.4 give offsets of 0.1, -0.1, 0.2, -0.2 from
            ' refPoint.
            Dim flatPlane As Boolean = System.Math.Abs(plane.normal.z) > 0.95
            If flatPlane Then
                Dim shift As Double = 0.1 * (attempt + 1) * System.Math.Pow(-1, attempt)
                searchPoint += shift * vAzimuth
            Else
                Dim azimuthLine As Line = New Line(pivotPoint, vAzimuth)
                ' Otherwise the next search point is where the azimuth line through the current
                ' pivot meets the plane.
                searchPoint = Intersections.LineIntersectionPoint(plane, azimuthLine)
            End If
        Next attempt

        Dim newPP As Point3
        ' With forced alignment the returned pivot is refPoint itself, while the reaches still
        ' come from the search.
        If forceDrillOriginAlignedRefPoint Then
            newPP = refPoint
        Else
            newPP = bestPivot + _drill.PivotPointHeight * Vector3.Up
        End If
        ' The vertical extents are the rig height above and below the pivot point.
        Return New DrillRigPlacementBoundary(newPP, azimuth, startMaxPivotHeightFromLeft, startMaxPivotHeightFromRight, _drill.Height - _drill.PivotPointHeight, _drill.PivotPointHeight)
    End Function

#Region "Setup Drill"


    ''' <summary>
    ''' Using drill constraints and project parameters, attempts to optimize drill placement
    ''' </summary>
    ''' <param name="plane"></param>
    ''' <param name="minimumLeftOffset">Offset from insulation layer that you want drill setup to respect (i.e. reinforcement offset)</param>
    ''' <param name="minimumRightOffset">Offset from insulation layer that you want drill setup to respect (i.e. reinforcement offset)</param>
    ''' <param name="refPoint">Where on the plane should we make an attempt to setup the drill?</param>
    ''' <param name="azimuth"></param>
    ''' <returns></returns>
    ''' <exception cref="DrillingException"></exception>
    Public Function SetupDrill(plane As Plane3, minimumLeftOffset As Double, minimumRightOffset As Double, refPoint As Point3,
                               azimuth As Double, forceDrillOriginAlignedRefPoint As Boolean) As PivotingRegion2
        ' The forced-alignment flag is honoured only for rigs with fixed pivots; a null refPoint
        ' surfaces as a DrillingException from Pivot.
        Dim drillPivotSetup = Pivot(plane, minimumLeftOffset, minimumRightOffset, refPoint, azimuth, If(Drill.UseFixedPivots, forceDrillOriginAlignedRefPoint, False))
        Return Drill.ConstructPivotRegion(drillPivotSetup, minimumLeftOffset, minimumRightOffset)
    End Function

    ''' <summary>
    ''' Using drill constraints and project parameters, attempts to optimize drill placement
    ''' </summary>
    ''' <param name="plane"></param>
    ''' <param name="minimumLeftOffset">Offset from insulation layer that you want drill setup to respect (i.e. reinforcement offset)</param>
    ''' <param name="minimumRightOffset">Offset from insulation layer that you want drill setup to respect (i.e. reinforcement offset)</param>
    ''' <param name="refPoint">Where on the plane should we make an attempt to setup the drill?</param>
    ''' <param name="azimuth"></param>
    ''' <param name="alternate_drill">Use a specific drill instead of the native drill definition</param>
    ''' <returns></returns>
    ''' <exception cref="DrillingException"></exception>
    Public Function SetupDrill(plane As Plane3, minimumLeftOffset As Double, minimumRightOffset As Double, refPoint As Point3,
                               azimuth As Double, alternate_drill As DrillRig, forceDrillOriginAlignedRefPoint As Boolean) As PivotingRegion2
        ' Unlike the other overload, missing inputs return Nothing rather than throwing.
        If plane Is Nothing Then
            Return Nothing
        End If
        If refPoint Is Nothing Then
            Return Nothing
        End If
        If alternate_drill Is Nothing Then
            Return Nothing
        End If
        ' Pivot reads the rig from its own instance, so a temporary module built with the
        ' alternate rig and the same void meshes runs the search.
        Dim drillPivotSetup = New DrillPlacementModule(alternate_drill, _voidMeshes).Pivot(plane, minimumLeftOffset, minimumRightOffset, refPoint, azimuth, If(alternate_drill.UseFixedPivots, forceDrillOriginAlignedRefPoint, False))
        Return alternate_drill.ConstructPivotRegion(drillPivotSetup, minimumLeftOffset, minimumRightOffset)
    End Function

#End Region


#Region "Helper Functions"

    ''' <summary>
    ''' Bisects the fraction of distance by which the rig column, running from basePoint to
    ''' topPoint, can slide along direction without its shifted side or its top edge crossing a
    ''' segment. A clear full shift returns 1 at once. Otherwise the interval [0,2] is halved to
    ''' [0,1] and bisected until it is narrower than 0.001, and its midpoint is returned. Example:
    ''' blocked at 1, clear at 0.5 and blocked at 0.75 narrows the interval to [0.5,0.75] and tests
    ''' 0.625 next.
    ''' </summary>
    Private Function CalculateBestPivotPoint(basePoint As Point3, topPoint As Point3, direction As Vector3, distance As Double,
                                               segments As IEnumerable(Of LineSegment)) As Double
        Dim nearNeg = 0.0
        Dim farNeg = 2.0
        Dim testPos = 1.0

        While (farNeg - nearNeg) > 0.001
            Dim shiftedBase As Point3 = basePoint + testPos * distance * direction
            Dim shiftedTop As Point3 = topPoint + testPos * distance * direction
            Dim lsSide1 = New LineSegment(shiftedBase, shiftedTop)
            Dim lsSide2 = New LineSegment(topPoint, shiftedTop)
            If collision(lsSide1, segments) OrElse
               collision(lsSide2, segments) Then
                farNeg = nearNeg + 0.5 * (farNeg - nearNeg)
            Else
                If testPos = 1.0 Then Exit While
                nearNeg = nearNeg + 0.5 * (farNeg - nearNeg)
            End If
            testPos = 0.5 * (nearNeg + farNeg)
        End While
        Return testPos
    End Function

    ''' <summary>
    ''' Generalized
    ''' </summary>
    ''' <param name="testLine"></param>
    ''' <param name="segments"></param>
    ''' <returns></returns>
    Protected Function collision(testLine As LineSegment, segments As IEnumerable(Of LineSegment)) As Boolean
        For Each ls As LineSegment In segments
            Dim tup As Tuple(Of Double, Double) = Line.getSkewComponents(testLine, ls)
            Dim t = tup.Item1
            Dim s = tup.Item2

            ' Both parameters are compared with their segment's length, so a hit counts only when
            ' the closest-approach point falls within both segments, endpoints included.
            If 0 <= t AndAlso t <= testLine.Length AndAlso 0 <= s AndAlso s <= ls.Length Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "Get/Set Properties"
    ''' <summary>
    ''' True when both collections have the same count and every distinct project mesh is also held
    ''' here, compared with the meshes' default equality. Intersect yields distinct items, so
    ''' duplicates in projectVoidMeshes make the result False.
    ''' </summary>
    Public Function VoidMeshesValid(projectVoidMeshes As IEnumerable(Of Mesh)) As Boolean
        Return _voidMeshes.Count = projectVoidMeshes.Count AndAlso
       _voidMeshes.Intersect(projectVoidMeshes).Count = projectVoidMeshes.Count
    End Function
#End Region
End Class
End Namespace
