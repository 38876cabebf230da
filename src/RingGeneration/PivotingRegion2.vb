Imports System.Drawing
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Extensions
Imports ZaltaLor.Common.Serialization
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Aegis.Base
Imports ZaltaLor.Common.Core.Interfaces

Namespace RingGeneration
''' <summary>
''' Defines a region available for pivoting.
''' </summary>
''' <remarks></remarks>
Partial Public Class PivotingRegion2
    Implements ICloneable
    Implements IStreamable

#Region " Limits in local coordinates with respect to the pivot plane "
    ''' <summary>
    ''' Local coordinates use u along uVector and v along vVector. v = 0 is the pivot level.
    ''' </summary>
    Private ring_pivotPlane As CoordinatePlane3

    Private leftMost As Double
    Private rightMost As Double
    Private mastLeftOffset As Double
    Private mastRightOffset As Double
    Private topMost As Double
    Private pivotRegionMast As List(Of PointF)
    Private pivotMinWidth As Double
    Private pivotMinHeight As Double
#End Region

#Region " Placement boundaries "
    Private placementBoundaries As DrillRigPlacementBoundary

    ''' <summary>
    ''' Privately store this value during construction and the WOBs command will adjust the PivotHeight. I do not believe that
    ''' anything other than that will change this value.
    ''' </summary>
    ''' <remarks></remarks>
    Private ring_pivotHeight As Double

    ''' <summary>
    ''' I assume that the max height about the pivot height will not change...
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property PivotHeight As Double
        Get
            Return ring_pivotHeight
        End Get
    End Property
#End Region

#Region " Pivot point options "
    Public Enum TypeOfPivotRegion
        ConstantElevation = 0
        FixedPivots = 1
    End Enum

    ''' <summary>
    ''' This is the default for new and moved regions. Read replaces it only for streams of version
    ''' 3 or later.
    ''' </summary>
    Private ring_pivotRegionType As TypeOfPivotRegion = TypeOfPivotRegion.ConstantElevation
#End Region

    Private ring_fixedPivots As List(Of Pivot) = Nothing
    Const PivotResolutionInTurns As Integer = 4

    ''' <summary>
    ''' Creates a new pivot region.
    ''' </summary>
    ''' <param name="origin"></param>
    ''' <param name="azimuth"></param>
    ''' <param name="uMin"></param>
    ''' <param name="uMax"></param>
    ''' <param name="pivotHeight"></param>
    ''' <param name="top"></param>
    ''' <remarks></remarks>
    Private Sub New(ByVal origin As Point3, ByVal azimuth As Double, ByVal leftOffset As Double, ByVal rightOffset As Double _
                    , ByVal uMin As Double, ByVal uMax As Double, ByVal pivotHeight As Double, ByVal top As Double, _
                    ByVal mast As List(Of PointF), ByVal minWidth As Double, ByVal minHeight As Double)
        ' The plane's azimuth is the argument plus PI. Every rebuild passes normal.azimuth -
        ' Math.PI so the constructor adds PI back and the new plane faces the same way.
        ring_pivotPlane = New CoordinatePlane3(origin, azimuth + Math.PI, 0, 0)
        mastLeftOffset = leftOffset
        mastRightOffset = rightOffset

        Me.leftMost = uMin
        Me.rightMost = uMax

        Me.ring_pivotHeight = pivotHeight
        Me.topMost = top

        Me.pivotRegionMast = mast

        Me.pivotMinWidth = minWidth
        Me.pivotMinHeight = minHeight
    End Sub

    ''' <summary>
    ''' The region spans the placement boundary: from its left wall to its right wall, its bottom
    ''' below the pivot level and its top above it, as Read rebuilds the boundary.
    ''' </summary>
    Public Sub New(ByVal boundary As DrillRigPlacementBoundary, ByVal leftOffset As Double, ByVal rightOffset As Double,
                   ByVal mast As List(Of PointF), ByVal minWidth As Double, ByVal minHeight As Double)
        Me.New(boundary.PlaneOrigin, boundary.PlaneAzimuth, leftOffset, rightOffset, -boundary.DistanceToLeftWall, boundary.DistanceToRightWall,
               boundary.DistanceToBottom, boundary.DistanceToTop, mast, minWidth, minHeight)
        placementBoundaries = boundary
    End Sub

    Public Sub New(ByVal inputStream As System.IO.Stream)
        Read(inputStream)
    End Sub

    ''' <summary>
    ''' Defines the allowed pivot region as FixedPivots or ConstantElevation.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PivotRegionType As TypeOfPivotRegion
        Get
            Return ring_pivotRegionType
        End Get
        Set(ByVal newType As TypeOfPivotRegion)
            ring_pivotRegionType = newType
        End Set
    End Property

    ''' <summary>
    ''' Discrete pivot points as an indexed collection. These can be 'visited' using the FindNearestPivot function.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FixedPivots As List(Of Pivot)
        Get
            ' The stored list itself is returned, so callers can change it without going through
            ' the setter.
            Return ring_fixedPivots
        End Get
        Set(ByVal newPivots As List(Of Pivot))
            ' An empty list is stored as Nothing, so the getter never returns an empty list.
            If newPivots Is Nothing OrElse newPivots.Count = 0 Then
                ring_fixedPivots = Nothing
            Else
                ' A new list is built so that adding or removing items in the caller's list does
                ' not change this region.
                ring_fixedPivots = New List(Of Pivot)
                For Each pivot In newPivots
                    ring_fixedPivots.Add(pivot.Copy(ring_pivotPlane))
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defines the plane that is used to construct this pivot region.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PivotPlane As CoordinatePlane3
        Get
            Return ring_pivotPlane
        End Get
    End Property

    ''' <summary>
    ''' Returns a three-point collection defined by the size of the pivot region. This collection is usually used
    ''' by the UI to draw control points for the pivot region.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ControlPoints As Point3()
        Get
            ' Index order is left, right, top-centre, and it must match the indices
            ' MoveControlPoint tests.
            Return New Point3() {ring_pivotPlane.getPointAt(leftMost, 0), ring_pivotPlane.getPointAt(rightMost, 0) _
                                 , ring_pivotPlane.getPointAt((leftMost + rightMost) / 2, topMost)}
        End Get
    End Property

    ''' <summary>
    ''' Allows the pivot region points to be modified by the user.
    ''' </summary>
    ''' <param name="pointIndex"></param>
    ''' <param name="vector"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MoveControlPoint(ByVal pointIndex As Integer, ByVal vector As Vector3) As PivotingRegion2
        ' Shoot me if, in the future, I ever come up with a brilliant way of varying behavior by index.
        Dim currentHorizontalOffset As Double = vector.dotProduct(ring_pivotPlane.uVector)
        If pointIndex = 0 Then
            ' The left edge may move freely but stays at least pivotMinWidth left of the right
            ' edge. For example, with leftMost -5, rightMost 5, pivotMinWidth 2 and an offset of
            ' +9, the result is Min(4, 3) = 3.
            Dim newUMin As Double = Math.Min(leftMost + currentHorizontalOffset, rightMost - pivotMinWidth)
            Return New PivotingRegion2(ring_pivotPlane.origin, ring_pivotPlane.normal.azimuth - Math.PI, mastLeftOffset, mastRightOffset, newUMin, rightMost _
                                        , ring_pivotHeight, topMost, pivotRegionMast, pivotMinWidth, pivotMinHeight)
        ElseIf pointIndex = 1 Then
            Dim newUMax As Double = Math.Max(rightMost + currentHorizontalOffset, leftMost + pivotMinWidth)
            Return New PivotingRegion2(ring_pivotPlane.origin, ring_pivotPlane.normal.azimuth - Math.PI, mastLeftOffset, mastRightOffset, leftMost, newUMax _
                                        , ring_pivotHeight, topMost, pivotRegionMast, pivotMinWidth, pivotMinHeight)
        Else
            Dim currentVerticalOffset As Double = vector.dotProduct(ring_pivotPlane.vVector)
            ' The clamp keeps topMost + PivotHeight at or above pivotMinHeight. For example, a
            ' pivot height of 3 and a minimum height of 5 keep topMost at 2 or above.
            Dim newTopMost As Double = Math.Max(topMost + currentVerticalOffset, pivotMinHeight - ring_pivotHeight)
            Return New PivotingRegion2(ring_pivotPlane.origin, ring_pivotPlane.normal.azimuth - Math.PI, mastLeftOffset, mastRightOffset, leftMost, rightMost _
                                        , ring_pivotHeight, newTopMost, pivotRegionMast, pivotMinWidth, pivotMinHeight)
        End If
    End Function

    ''' <summary>
    ''' Defines the placement boundary path of this pivot region. This is
    ''' commonly used to define the placement boundary for nearby equipment.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PlacementBoundary() As PiecewiseLinearPath3
        Dim lowLeft, topLeft, topRight As Point3

        ' v = 0 is the pivot level, so the bottom edge at -PivotHeight sits PivotHeight below it.
        ' The path repeats lowLeft to close the rectangle.
        lowLeft = ring_pivotPlane.getPointAt(leftMost, -ring_pivotHeight)
        topLeft = ring_pivotPlane.getPointAt(leftMost, topMost)
        topRight = ring_pivotPlane.getPointAt(rightMost, topMost)

        Dim lowRight As Point3 = ring_pivotPlane.getPointAt(rightMost, -ring_pivotHeight)

        Return New PiecewiseLinearPath3(New Point3() {lowLeft, topLeft, topRight, lowRight, lowLeft})
    End Function

    ''' <summary>
    ''' Returns the placement boundary path projected onto the given plane.
    ''' </summary>
    ''' <param name="plane"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PlacementBoundary(ByVal plane As Plane3) As PiecewiseLinearPath3
        Dim lowLeft, topLeft, topRight As Point3

        ' Each corner is carried along the pivot plane normal until it meets the given plane.
        lowLeft = Intersections.LineIntersectionPoint(plane, New Line(ring_pivotPlane.getPointAt(leftMost, -ring_pivotHeight), ring_pivotPlane.normal))
        topLeft = Intersections.LineIntersectionPoint(plane, New Line(ring_pivotPlane.getPointAt(leftMost, topMost), ring_pivotPlane.normal))
        topRight = Intersections.LineIntersectionPoint(plane, New Line(ring_pivotPlane.getPointAt(rightMost, topMost), ring_pivotPlane.normal))

        Dim lowRight As Point3 = Intersections.LineIntersectionPoint(plane, New Line(ring_pivotPlane.getPointAt(rightMost, -ring_pivotHeight), ring_pivotPlane.normal))

        Return New PiecewiseLinearPath3(New Point3() {lowLeft, topLeft, topRight, lowRight, lowLeft})
    End Function

    ''' <summary>
    ''' Creates a new pivot region translated in 3-space.
    ''' </summary>
    ''' <param name="vec"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Translate(ByVal vec As Vector3) As PivotingRegion2
        Return New PivotingRegion2(ring_pivotPlane.origin + vec, ring_pivotPlane.normal.azimuth - Math.PI, mastLeftOffset, mastRightOffset, leftMost, rightMost _
                                    , ring_pivotHeight, topMost, pivotRegionMast, pivotMinWidth, pivotMinHeight)
    End Function

    ''' <summary>
    ''' Returns the left and right offset in world units in order to encompass the rig's dimensions in the direction specified.
    ''' </summary>
    ''' <param name="dir">Direction of drilling.</param>
    ''' <returns></returns>
    ''' <remarks>As defined, this seems to be the negative of these offsets along the pivot displacement direction.</remarks>
    Private Function GetMastOffsets(ByVal dir As Vector3) As Tuple(Of Double, Double)
        dir = dir.norm
        Dim zProjection As Double = -dir.z
        Dim horizProjection As Double = dir.dotProduct(ring_pivotPlane.uVector)
        Dim minOffset As Double = Double.PositiveInfinity
        Dim maxOffset As Double = Double.NegativeInfinity

        For Each p In pivotRegionMast
            ' Each mast vertex is projected across the drilling direction. For a straight-down
            ' direction (0, 0, -1) this reduces to p.X, so a mast spanning X from -1.5 to 2 with
            ' both mast offsets at 0.5 gives offsets of 1.0 on the left and 1.5 on the right.
            Dim distance As Double = zProjection * p.X - horizProjection * p.Y

            minOffset = Math.Min(minOffset, distance)
            maxOffset = Math.Max(maxOffset, distance)
        Next

        ' Clamping at zero means these offsets can only pull a pivot further in from the ends. An
        ' empty mast outline leaves min at +infinity and max at -infinity, so both offsets come
        ' out as 0.
        Return New Tuple(Of Double, Double)(Math.Max(0, -minOffset - mastLeftOffset), Math.Max(0, maxOffset - mastRightOffset))
    End Function

    Public Function GetMastOutline(dir As Vector3, offset As PointF) As List(Of PointF)
        Dim zProjection As Double = -dir.z
        Dim horizProjection As Double = dir.dotProduct(ring_pivotPlane.uVector)
        Dim result As New List(Of PointF)
        For Each p As PointF In pivotRegionMast
            ' For a unit dir lying in the pivot plane this rotates each mast vertex. The X
            ' coordinate matches the distance used in GetMastOffsets. Unlike GetMastOffsets, dir
            ' is not normalized here, so the outline scales with its length.
            Dim newpt As New PointF(zProjection * p.X - horizProjection * p.Y + offset.X,
                                    horizProjection * p.X + zProjection * p.Y + offset.Y)
            result.Add(newpt)
        Next
        Return result
    End Function

    Public Function PivotBoundaryPath() As List(Of PiecewiseLinearPath3)
        Select Case ring_pivotRegionType
            Case TypeOfPivotRegion.ConstantElevation
                Return New List(Of PiecewiseLinearPath3)(New PiecewiseLinearPath3() {ConstantElevationBoundary()})

            Case TypeOfPivotRegion.FixedPivots
                Return FixedRegionBoundary()
        End Select

        ' This is reached only for an enum value outside the two defined, such as an integer
        ' loaded by Read.
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the nearest pivot in the given pivot region to the given line.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindNearestPivot(ByVal line As Line) As Point3
        Select Case ring_pivotRegionType
            Case TypeOfPivotRegion.ConstantElevation
                ' This case clamps to the mast-offset limits for the line's direction.
                ' FindPivotOnLine clamps only to the segment ends.
                Return ConstantElevationPivot(line)

            Case TypeOfPivotRegion.FixedPivots
                Dim pivot As Pivot = FindNearestFixedPivot(line)
                If pivot Is Nothing Then
                    Return Nothing
                Else
                    ' Nothing means there are no fixed pivots or no line.
                    Return pivot.ToWorld
                End If
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Start with FindNearestPivot and then if this is a CE region and a point doesn't intersect, projects onto the nearest point.
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindPivotOnLine(ByVal line As Line) As Point3
        Select Case ring_pivotRegionType
            Case TypeOfPivotRegion.ConstantElevation
                Return ConstantElevationPivot(line, True)

            Case Else
                Return FindNearestPivot(line)
        End Select
    End Function

    ''' <summary>
    ''' Returns the pair of points at the left and right extremes of the CE region.
    ''' </summary>
    ''' <param name="drillDirection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindExtremePoints(ByVal drillDirection As Vector3) As Tuple(Of Point3, Point3)
        Select Case ring_pivotRegionType
            Case TypeOfPivotRegion.ConstantElevation
                Return ConstantElevationExtremePoints(drillDirection)

            Case TypeOfPivotRegion.FixedPivots
                Return ConstantElevationExtremePoints(drillDirection)

        End Select

        Return Nothing
    End Function

#Region " Pivot region methods "
    ''' <summary>
    ''' Start with the mast offset dimensions here.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConstantElevationLineSegment() As LineSegment
        ' The constant elevation span lies at pivot level, inset from each side by its mast
        ' offset.
        Dim leftCorner As Point3 = ring_pivotPlane.getPointAt(leftMost + mastLeftOffset, 0)
        Dim rightCorner As Point3 = ring_pivotPlane.getPointAt(rightMost - mastRightOffset, 0)

        Return New LineSegment(leftCorner, rightCorner)
    End Function

    ''' <summary>
    ''' Returns the path of the Constant Elevation pivot region.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConstantElevationBoundary() As PiecewiseLinearPath3
        Dim segment As LineSegment = ConstantElevationLineSegment()

        Return New PiecewiseLinearPath3(New Point3() {segment.Point, segment.SecondPoint})
    End Function

    ''' <summary>
    ''' Returns the pivot for the CE region that is closest to the given line.
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConstantElevationPivot(ByVal line As Line, Optional ByVal linePinned As Boolean = False) As Point3
        Dim segment As LineSegment = ConstantElevationLineSegment()

        ' Item1 is used as a distance along the segment from segment.Point, in the same units as
        ' segment.Length. A Nothing or NaN result is treated as parallel and falls through to the
        ' midpoint.
        Dim skewComponents As Tuple(Of Double, Double) = Line.getSkewComponents(segment, line)

        If Not (skewComponents Is Nothing OrElse Double.IsNaN(skewComponents.Item1)) Then
            ' When pinned, the pivot is clamped only to the bare segment ends. Otherwise it is
            ' clamped further in by the mast offsets for this line's direction.
            If linePinned Then
                If skewComponents.Item1 < 0 Then
                    Return segment.Point
                End If

                Dim extended As Boolean = skewComponents.Item1 > segment.Length
                If extended Then
                    Return segment.SecondPoint
                End If
            Else
                Dim offsetPair = GetMastOffsets(line.Direction)
                ' The start check runs first. If the two offsets together exceed the segment
                ' length, the start-side point wins.
                Dim beforeStart As Boolean = skewComponents.Item1 < offsetPair.Item1

                If beforeStart Then
                    Return segment.Point + offsetPair.Item1 * segment.Direction
                End If

                If skewComponents.Item1 > segment.Length - offsetPair.Item2 Then
                    Return segment.SecondPoint - offsetPair.Item2 * segment.Direction
                End If
            End If

            Return segment.getPointAt(skewComponents.Item1)
        End If

        ' If they are parallel, just return the midpoint of the segment.
        Return Point3.midpoint(segment.Point, segment.SecondPoint)
    End Function

    ''' <summary>
    ''' Finds the extreme points available to the given drill direction.
    ''' </summary>
    ''' <param name="drillDirection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConstantElevationExtremePoints(ByVal drillDirection As Vector3) As Tuple(Of Point3, Point3)
        Dim offsetPair As Tuple(Of Double, Double) = GetMastOffsets(drillDirection)
        Dim segment As New LineSegment(ring_pivotPlane.getPointAt(leftMost + mastLeftOffset, 0), ring_pivotPlane.getPointAt(rightMost - mastRightOffset, 0))

        ' If the two offsets exceed the segment length, the first point lies beyond the second
        ' along the segment.
        Return New Tuple(Of Point3, Point3)(segment.Point + offsetPair.Item1 * segment.Direction, segment.SecondPoint - offsetPair.Item2 * segment.Direction)
    End Function

    ''' <summary>
    ''' For discrete pivot regions, this returns the path defining the pivot hotspot(s) region.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FixedRegionBoundary() As List(Of PiecewiseLinearPath3)
        ' With no fixed pivots this returns Nothing, and PivotBoundaryPath passes that on.
        If ring_fixedPivots Is Nothing OrElse ring_fixedPivots.Count = 0 Then Return Nothing

        Dim result As New List(Of PiecewiseLinearPath3)

        ' Assuming that each pivot region will be 0.05 meters in width...
        Dim halfU As Double = 0.025
        Dim halfV As Double = 0.025
        For Each pivot In ring_fixedPivots
            Dim left As Double = pivot.LocalPoint.x - halfU
            Dim right As Double = pivot.LocalPoint.x + halfU
            Dim bottom As Double = pivot.LocalPoint.y - halfV
            Dim top As Double = pivot.LocalPoint.y + halfV

            Dim pts As New List(Of Point3)
            Dim ll As New Point2(left, top)
            Dim lr As New Point2(right, top)
            Dim ur As New Point2(right, bottom)
            Dim ul As New Point2(left, bottom)

            pts.Add(ring_pivotPlane.getPointAt(ll))
            pts.Add(ring_pivotPlane.getPointAt(lr))
            pts.Add(ring_pivotPlane.getPointAt(ur))
            pts.Add(ring_pivotPlane.getPointAt(ul))
            pts.Add(ring_pivotPlane.getPointAt(ll))
            result.Add(New PiecewiseLinearPath3(pts))

            ' Create a cross to illustrate the pivot
            pts = New List(Of Point3)
            pts.Add(ring_pivotPlane.getPointAt(ll))
            pts.Add(ring_pivotPlane.getPointAt(ur))
            result.Add(New PiecewiseLinearPath3(pts))

            pts = New List(Of Point3)
            pts.Add(ring_pivotPlane.getPointAt(lr))
            pts.Add(ring_pivotPlane.getPointAt(ul))
            result.Add(New PiecewiseLinearPath3(pts))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Defines the nearest FIXED pivot to the given line. I define it as the
    ''' distance between the centroid of the given pivot and the line.
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindNearestFixedPivot(ByVal line As Line) As Pivot
        If line Is Nothing Then Return Nothing
        If ring_fixedPivots Is Nothing OrElse ring_fixedPivots.Count = 0 Then Return Nothing
        ' A single pivot is returned however far it is from the line.
        If ring_fixedPivots.Count = 1 Then Return ring_fixedPivots(0)

        Dim result As Pivot = Nothing

        ' Now find the Pivot that minimizes the distance between the
        ' center of the pivot and line.
        Dim minDistance As Double = Double.MaxValue
        result = Nothing
        For Each pivot In ring_fixedPivots
            Dim worldPivot As Point3 = pivot.ToWorld
            Dim dist As Double = Line.getDistance(worldPivot, line)
            ' With <=, the later pivot in the list wins a tie. If every distance is NaN, the
            ' result stays Nothing.
            If dist <= minDistance Then
                minDistance = dist
                result = pivot
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the two pivots that are at the extremes in the positive and negative U direction.
    ''' </summary>
    ''' <param name="drillDirection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindExtremeFixedPivots(ByVal drillDirection As Vector3) As Tuple(Of Point3, Point3)
        If ring_fixedPivots Is Nothing OrElse ring_fixedPivots.Count = 0 Then Return Nothing
        If ring_fixedPivots.Count = 1 Then Return New Tuple(Of Point3, Point3)(ring_fixedPivots(0).ToWorld, ring_fixedPivots(0).ToWorld)

        Dim leftMostPivot As Pivot = ring_fixedPivots(0)
        Dim rightMostPivot As Pivot = ring_fixedPivots(0)
        For Each pivot In ring_fixedPivots.Skip(1)
            ' Strict comparisons keep the first pivot found when x values tie.
            If pivot.LocalPoint.x < leftMostPivot.LocalPoint.x Then leftMostPivot = pivot
            If pivot.LocalPoint.x > rightMostPivot.LocalPoint.x Then rightMostPivot = pivot
        Next

        Return New Tuple(Of Point3, Point3)(leftMostPivot.ToWorld, rightMostPivot.ToWorld)
    End Function
#End Region

#Region " Persistence "
    Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read
        Dim reader As New IO.BinaryReader(inputStream)
        Dim currentVersion As Integer = reader.ReadInt32()

        ' The newest format is version 4. Fields added in later versions are read only when
        ' present. Fields missing from an older stream keep whatever value this instance already
        ' holds.
        VersionHelpers.CheckVersion(4, currentVersion, Me.GetType.Name)

        ' The stream holds normal.azimuth + PI. Subtracting PI gives the constructor's azimuth
        ' argument, and CoordinatePlane3 then gets the same value the constructor would pass it.
        ring_pivotPlane = New CoordinatePlane3(reader.ReadPoint3(), reader.ReadDouble - Math.PI, 0, 0)

        leftMost = reader.ReadDouble()
        rightMost = reader.ReadDouble()
        mastLeftOffset = reader.ReadDouble()
        mastRightOffset = reader.ReadDouble()
        ring_pivotHeight = reader.ReadDouble()
        topMost = reader.ReadDouble()

        Dim mastVertexCount As Integer = reader.ReadInt32

        pivotRegionMast = New List(Of PointF)
        For i As Integer = 0 To mastVertexCount - 1
            pivotRegionMast.Add(reader.ReadPointF)
        Next

        Dim loadMinimizations As Boolean = currentVersion >= 2
        If loadMinimizations Then
            pivotMinWidth = reader.ReadDouble
            pivotMinHeight = reader.ReadDouble
        End If

        If currentVersion >= 3 Then
            ring_pivotRegionType = reader.ReadInt32()
        End If

        If currentVersion >= 4 Then
            ' Read the indexed pivot locations.
            Dim pivotCount As Integer = reader.ReadInt32
            ' A zero count leaves ring_fixedPivots as it was. Write stores a Nothing list as 0.
            If pivotCount > 0 Then
                ring_fixedPivots = New List(Of Pivot)
                For i As Integer = 1 To pivotCount
                    Dim pt As Point2 = reader.ReadPoint2
                    Dim holeCount As Integer = reader.ReadInt32
                    ring_fixedPivots.Add(New Pivot(ring_pivotPlane, pt, holeCount))
                Next
            End If
        End If

        ' This is built only when loading. The constructor leaves it Nothing.
        placementBoundaries = New DrillRigPlacementBoundary(ring_pivotPlane.origin, ring_pivotPlane.normal.azimuth - Math.PI, Math.Abs(leftMost), _
                                                     rightMost, topMost, ring_pivotHeight)
    End Sub

    Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        Dim writer As New IO.BinaryWriter(outputStream)
        ' Version 4 is written whatever saveAsReleaseVersion says. Field order must match Read
        ' exactly.
        writer.Write(4)
        writer.Write(ring_pivotPlane.origin)
        writer.Write(ring_pivotPlane.normal.azimuth + Math.PI)
        writer.Write(leftMost)
        writer.Write(rightMost)
        writer.Write(mastLeftOffset)
        writer.Write(mastRightOffset)
        writer.Write(ring_pivotHeight)
        writer.Write(topMost)

        writer.Write(pivotRegionMast.Count)
        For Each mastPt In pivotRegionMast
            writer.Write(mastPt)
        Next

        writer.Write(pivotMinWidth)
        writer.Write(pivotMinHeight)
        writer.Write(ring_pivotRegionType)

        ' Writing out the pivots.
        If ring_fixedPivots IsNot Nothing Then
            writer.Write(ring_fixedPivots.Count)
            For Each pivot In ring_fixedPivots
                writer.Write(pivot.LocalPoint)
                writer.Write(pivot.MaximumHoleCount)
            Next
        Else
            writer.Write(0)
        End If
    End Sub

    ''' <summary>
    ''' Performs a deep copy of this PivotRegion.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As PivotingRegion2
        ' The copy is a round trip through Write and Read. Anything Write does not store is not
        ' carried over, and placementBoundaries is rebuilt from the loaded values.
        Dim memStream As New IO.MemoryStream
        Write(memStream, 1000)
        memStream.Seek(0, IO.SeekOrigin.Begin)
        Return New PivotingRegion2(memStream)
    End Function

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' Fixed pivots and placement boundaries are not compared. Doubles are compared with
    ''' EffectivelyEquals, while mast points use exact Equals.
    ''' </summary>
    Public Overloads Function EqualValue(ByVal other As PivotingRegion2) As Boolean
        ' Use object value equality...
        If other Is Nothing Then Return False
        If Object.ReferenceEquals(Me, other) Then Return True

        If ring_pivotRegionType <> other.ring_pivotRegionType Then Return False
        If Not Me.PivotHeight.EffectivelyEquals(other.PivotHeight) Then Return False
        If Not Equals(Me.PivotPlane, other.PivotPlane) Then Return False

        If Not leftMost.EffectivelyEquals(other.leftMost) Then Return False
        If Not rightMost.EffectivelyEquals(other.rightMost) Then Return False
        If Not topMost.EffectivelyEquals(other.topMost) Then Return False
        If Not mastLeftOffset.EffectivelyEquals(other.mastLeftOffset) Then Return False
        If Not mastRightOffset.EffectivelyEquals(other.mastRightOffset) Then Return False

        If Not pivotMinWidth.EffectivelyEquals(other.pivotMinWidth) Then Return False
        If Not pivotMinHeight.EffectivelyEquals(other.pivotMinHeight) Then Return False

        ' Xor returns False when exactly one of the two mast lists is Nothing. After that, a
        ' non-Nothing list means both are set.
        If (pivotRegionMast Is Nothing) Xor (other.pivotRegionMast Is Nothing) Then Return False
        If pivotRegionMast IsNot Nothing Then
            If pivotRegionMast.Count = other.pivotRegionMast.Count Then
                For i As Integer = 0 To pivotRegionMast.Count - 1
                    If Not Equals(pivotRegionMast(i), other.pivotRegionMast(i)) Then Return False
                Next
            Else
                Return False
            End If
        End If

        Return True
    End Function
#End Region
End Class
End Namespace
