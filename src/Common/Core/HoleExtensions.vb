Imports iRing.Utilities.Logging
Imports iRing.Utilities.Strings

Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.Geometry.PolylineExtensions
Imports ZaltaLor.Common.Math.Geometry.Intersections

Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Extensions


Namespace Common.Core
''' <summary>
''' Extension helpers for hole geometry, priming delays, blast membership and charge copying. Most
''' of them return NaN, Nothing or an empty list on missing input.
''' </summary>
Public Module HoleExtensions
    Public Enum AngleWith As Integer
        Toe = 0
        Collar = 1
    End Enum

#Region "Geometry"
    ''' <summary>
    ''' Nothing, or a length below 0.1, counts as invalid.
    ''' </summary>
    Public Function HasValidLength(ByVal h As Hole) As Boolean
        Return Not h Is Nothing AndAlso Not h.length < 0.1
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function GetSortingAngle(ByVal hole As Hole, ByVal reference_point As Point3, ByVal reference_vector As Vector3, Optional ByVal angleWith As AngleWith = AngleWith.Toe) As Double
        ' This overload logs a warning and returns NaN on missing input, while the other overloads
        ' throw.
        If hole Is Nothing OrElse reference_point Is Nothing OrElse reference_vector Is Nothing OrElse hole.Ring Is Nothing OrElse hole.Ring.plane Is Nothing Then
            LogManager.GetDefaultContextLogger.Warning(My.Resources.Columns.GetSortingAngleFailed)
            Return Double.NaN
        End If

        ' The reference plane's azimuth is turned half a turn (PI) from the ring normal's azimuth,
        ' and its other two terms are 0.
        Dim ref As New CoordinatePlane3(reference_point, hole.Ring.plane.normal.azimuth - System.Math.PI, 0, 0)
        GetSortingAngle = GetSortingAngle(hole, reference_point, reference_vector, ref.normal, angleWith)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetSortingAngle(ByVal hole As Hole, ByVal ring_plane As CoordinatePlane3, ByVal reference_vector As Vector3, Optional ByVal angleWith As AngleWith = AngleWith.Toe) As Double
        If ring_plane Is Nothing OrElse reference_vector Is Nothing OrElse hole Is Nothing Then Throw New Exception(My.Resources.Columns.GetSortingAngleFailed)
        GetSortingAngle = GetSortingAngle(hole, ring_plane.origin, reference_vector, ring_plane.normal, angleWith)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetSortingAngle(ByVal hole As Hole, ByVal reference_point As Point3, ByVal reference_vector As Vector3, ByVal plane_normal As Vector3, Optional ByVal angleWith As AngleWith = AngleWith.Toe) As Double
        If hole Is Nothing OrElse reference_point Is Nothing OrElse reference_vector Is Nothing OrElse plane_normal Is Nothing Then Throw New Exception(My.Resources.Columns.GetSortingAngleFailed)

        Dim d As Vector3
        Select Case angleWith
            Case AngleWith.Toe
                d = (hole.Toe - reference_point).norm
            Case AngleWith.Collar
                d = (hole.Collar - reference_point).norm
            Case Else
                ' AngleWith is an Integer enum, so any other value cast to it ends up here.
                Throw New ArgumentException
        End Select

        GetSortingAngle = Vector3.SignedAngle(reference_vector, d, plane_normal)

        ' Folds angles above PI into the negative range. For example, 3*PI/2 comes out as -PI/2,
        ' so holes past the reference sort before it.
        If GetSortingAngle > System.Math.PI Then GetSortingAngle -= 2 * System.Math.PI
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateLineBetweenHole(ByVal hole1 As Hole, ByVal hole2 As Hole) As Line
        ' Returns Nothing when either hole is missing. The line passes through the midpoint of the
        ' collars and follows the summed directions.
        Return If(hole1 Is Nothing OrElse hole2 Is Nothing, Nothing, New Line(Point3.midpoint(hole1.Collar, hole2.Collar), hole1.Direction + hole2.Direction))
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateToeSpacing(ByVal hole1 As Hole, ByVal hole2 As Hole) As Double
        If hole1 Is Nothing OrElse hole2 Is Nothing Then Return Double.NaN

        '-- The toe that lies furthest back along the line between the holes defines the cutting plane for the other hole.
        Dim between_line As Line = CalculateLineBetweenHole(hole1, hole2)
        ' Only a single intersection with the other hole's polyline counts. Zero or several
        ' crossings fall through to NaN.
        If between_line.getProjectionComponentOf(hole1.Toe) < between_line.getProjectionComponentOf(hole2.Toe) Then
            Dim ip1 As List(Of Point3) = ContinuousPolylineIntersectionPoints(New Plane3(hole1.Toe, -1 * hole1.Direction), hole2.Polyline)
            If ip1.Count = 1 Then Return ip1(0).distanceTo(hole1.Toe)
        Else
            Dim ip2 As List(Of Point3) = ContinuousPolylineIntersectionPoints(New Plane3(hole2.Toe, -1 * hole2.Direction), hole1.Polyline)
            If ip2.Count = 1 Then Return ip2(0).distanceTo(hole2.Toe)
        End If

        Return Double.NaN
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateCollarSpacing(ByVal hole1 As Hole, ByVal hole2 As Hole) As Double
        If hole1 Is Nothing OrElse hole2 Is Nothing Then Return Double.NaN

        ' Taking the minimum of both directions makes the result independent of argument order.
        Return System.Math.Min(hole1.Polyline.CalculateDistance(hole2.Collar), hole2.Polyline.CalculateDistance(hole1.Collar))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateCollarOffsetFromRingPlane(ByVal h As Hole) As Double
        Dim plane As Plane3 = If(h IsNot Nothing, If(h.Ring IsNot Nothing, h.Ring.plane, Nothing), Nothing)
        ' The plane's signed distance is negated, so the sign is the opposite of signedDistanceTo.
        Return If(plane Is Nothing, Double.NaN, -h.Ring.plane.signedDistanceTo(h.Collar))
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateToeOffsetFromRingPlane(ByVal h As Hole) As Double
        Dim plane As Plane3 = If(h IsNot Nothing, h.Ring?.plane, Nothing)
        Return If(plane Is Nothing, Double.NaN, -h.Ring.plane.signedDistanceTo(h.Toe))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateRotationAngle(ByVal h As Hole, ByVal referenceRing As Ring) As Double
        If h Is Nothing OrElse referenceRing Is Nothing OrElse referenceRing.plane Is Nothing Then Return Double.NaN
        If h.Direction Is Nothing Then Return Double.NaN

        ' Rotation is measured against the reference ring's plane, not the hole's own ring.
        Dim pivot_plane As New CoordinatePlane3(referenceRing.plane)
        CalculateRotationAngle = pivot_plane.ApparentRotation(h.Direction)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateRotationAngle(ByVal h As Hole) As Double
        If h Is Nothing OrElse h.Ring Is Nothing OrElse h.Ring.plane Is Nothing Then Return Double.NaN
        If h.Direction Is Nothing Then Return Double.NaN
        Return CalculateRotationAngle(h, h.Ring)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateRotationAngle(ByVal h As Hole, ByVal is_surveyed As Boolean) As Double
        If Not h Is Nothing AndAlso Not h.Ring Is Nothing AndAlso Not h.Ring.plane Is Nothing Then
            Dim direction_missing As Boolean = h.Direction Is Nothing

            If direction_missing Then Return Double.NaN

            ' The direction comes from the surveyed or planned line, not from h.Direction.
            ' h.Direction must still be set.
            Dim hole_line As HoleLine = If(is_surveyed, h.Surveyed, h.Planned)

            If hole_line Is Nothing Then Return Double.NaN
            Dim p As New CoordinatePlane3(h.Ring.plane)
            Return p.ApparentRotation(hole_line.Polyline.Direction)
        Else
            Return Double.NaN
        End If
    End Function


    ''' <summary>
    ''' Calculates an apparent rotation for the direction vector of a hole.
    ''' </summary>
    ''' <param name="h">The hole of which to calculate the apparent rotation depending on its direction vector.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateApparentRotation(ByVal h As Hole) As Double
        ' h itself must not be Nothing. Only the ring, plane, normal and direction are checked.
        If h.Ring Is Nothing OrElse h.Ring.plane Is Nothing OrElse h.Ring.plane.normal Is Nothing OrElse h.Direction Is Nothing Then Return Double.NaN


        Dim p As CoordinatePlane3
        Dim secondNormal As Vector3
        ' Builds a vertical plane at the collar from the horizontal part of the ring normal. With
        ' Up as (0,0,1), a normal of (1,0,0) gives y_axis (0,1,0) and secondNormal (0,0,1). The
        ' ring's tilt therefore has no effect on the result, but the ring normal must have a
        ' horizontal part.
        Dim zLessNormal As New Vector3(h.Ring.plane.normal.x, h.Ring.plane.normal.y, 0)
        Dim y_axis As Vector3 = Vector3.Up.crossProduct(zLessNormal).norm
        secondNormal = zLessNormal.crossProduct(y_axis).norm
        p = New CoordinatePlane3(h.Collar, y_axis, secondNormal)

        If p Is Nothing Then
            Return Double.NaN
        End If

        If h.Direction Is Nothing Then Return Double.NaN

        Return p.ApparentRotation(h.Direction)
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateAngleFromVertical(ByVal h As Hole) As Double
        If h Is Nothing OrElse h.Ring Is Nothing OrElse h.Ring.plane Is Nothing OrElse h.Ring.plane.normal Is Nothing OrElse h.Direction Is Nothing Then Return Double.NaN


        Dim ring_normal As Vector3 = h.Ring.plane.normal
        ' ring_up is horizontal and lies in the ring plane, and ring_north is the direction up the
        ' ring plane. For a normal of (1,0,0), ring_up is (0,1,0) and ring_north is (0,0,1), so
        ' the angle is measured from straight down within the plane.
        Dim ring_up As Vector3 = Vector3.Up.crossProduct(ring_normal).norm
        Dim ring_north As Vector3 = ring_normal.crossProduct(ring_up).norm

        Dim vector_to_measure_to As Vector3 = -1 * ring_north

        Dim projected_dir As Vector3 = h.Ring.plane.project(h.Direction).norm
        Dim angle As Double = Vector3.angleBetween(projected_dir, vector_to_measure_to)
        ' Any in-plane direction pointing above horizontal is capped at PI/2, so the result always
        ' lies between 0 and PI/2.
        CalculateAngleFromVertical = If(angle > System.Math.PI * 0.5, System.Math.PI * 0.5, angle)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateAngleFactor(ByVal h As Hole) As Double
        If h Is Nothing OrElse h.Ring Is Nothing OrElse h.Ring.plane Is Nothing OrElse h.Ring.plane.normal Is Nothing OrElse h.Direction Is Nothing Then Return Double.NaN


        Dim angle_from_vertical As Double = CalculateAngleFromVertical(h)
        Dim cos_of_angle As Double = System.Math.Cos(angle_from_vertical)

        ' The factor is never 0. A cosine that rounds to 0 at 5 digits is replaced by 1. For
        ' example, 60 degrees gives 0.5 and 90 degrees gives 1.
        Return If(System.Math.Round(cos_of_angle, 5) = 0, 1, cos_of_angle)
    End Function

#End Region
#Region "Rotation"
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateTiltAngle(ByVal h As Hole) As Double
        '-- Analysis of this vector with support from: http://mathforum.org/library/drmath/view/51846.html.
        If h Is Nothing OrElse h.Ring Is Nothing OrElse h.Ring.plane Is Nothing OrElse h.Ring.plane.normal Is Nothing OrElse h.Direction Is Nothing Then Return Double.NaN


        Dim normal As Vector3 = h.Ring.plane.GetFacingVector()
        Dim East As Vector3 = normal.crossProduct(Vector3.Up)
        Dim direction As Vector3 = h.Direction

        '-- Get the direction vector "up" the ring plane.
        Dim up_direction As Vector3 = East.crossProduct(direction).norm
        ' The sign of this product decides which cross-product order is used, so the up direction
        ' stays on the side of the ring's facing vector.
        Dim direction_projection As Double = normal.dotProduct(up_direction)

        ' This is an exact comparison with 0. Only a product that is exactly zero takes this
        ' branch.
        If direction_projection = 0 Then
            '-- The ring and holes are perpendicular, or are on the ringplane.
            Return h.Ring.plane.normal.dump
        ElseIf direction_projection < 0 Then
            '-- Keep the up direction consistent with the ring plane normal direction.
            up_direction = direction.crossProduct(East).norm
        End If

        Return up_direction.dump
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateHoleAzimuthDegrees(ByVal h As Hole) As Double
        If h Is Nothing Then Return Double.NaN
        Return If(h.Direction Is Nothing, Double.NaN, Angles.Radians2Degrees(h.Direction.azimuth))
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function CalculateAngleFromHorizontal(ByVal h As Hole) As Double
        Const minimum_projection_length As Double = 0.01
        If h Is Nothing OrElse h.Direction Is Nothing Then Return Double.NaN


        '-- Get direction vector, and project on to the Z=0 - plane.
        Dim dir As Vector3 = h.Direction
        Dim proj_on_XY As New Vector3(dir.x, dir.y, 0)

        '-- Check if the projected vector has a valid length, correct if so.
        If proj_on_XY.magnitude < minimum_projection_length Then proj_on_XY = Vector3.North

        '-- Calculate the apparant dip.
        CalculateAngleFromHorizontal = Angles.Radians2Degrees(AngleBetween.Vector_Vector(dir, proj_on_XY))

        '-- Apply a direction.
        If h.IsHoleUp Then
            Return CalculateAngleFromHorizontal
        Else
            Return -CalculateAngleFromHorizontal
        End If
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsHoleUp(ByVal hole As Hole, ByVal ring_up_vector As Vector3) As Boolean
        '-- Get the angle between hole direction and ring_up.
        Dim angle As Double = Vector3.angleBetween(hole.Direction, ring_up_vector)

        '-- Drop out when an angle larger than 90 degrees is indicated. This is sufficient in practical applciations.
        Return angle <= System.Math.PI * 0.5
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsHoleUp(ByVal h As Hole) As Boolean
        If h Is Nothing OrElse h.Ring Is Nothing OrElse h.Ring.plane Is Nothing Then
            Return False
        Else
            '-- Get the Ring-normal.
            Dim ring_normal As Vector3 = h.Ring.plane.normal

            '-- Calculate Up-vector.
            Dim ring_up As Vector3 = Vector3.Up.crossProduct(ring_normal).norm

            '-- Calculate direction up.
            Dim ring_normal_up As Vector3 = ring_normal.crossProduct(ring_up).norm

            Return h.IsHoleUp(ring_normal_up)
        End If
    End Function
#End Region
#Region "DistanceCalculations"
    <System.Runtime.CompilerServices.Extension()>
    Public Function getPointInHole(ByVal h As Hole, ByVal distanceFromCollar As Double) As Point3
        Return h.Polyline.GetPointOnPolyline(distanceFromCollar)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function getCompInHole(ByVal h As Hole, ByVal distanceFromCollar As Double) As Double
        ' Clamps to the hole. For a 20 long hole, -1 gives 0 and 25 gives 20.
        If distanceFromCollar < 0 Then
            Return 0
        ElseIf distanceFromCollar > h.Polyline.Length Then
            Return h.Polyline.Length
        Else
            Return distanceFromCollar
        End If
    End Function

    ''' <summary>
    ''' Calculates the projection component in hole for the given point.
    ''' </summary>
    ''' <param name="h">The hole the projection of which should be calculated.</param>
    ''' <param name="point">The point of which to calculate the projection. The exact/ explicit value of the component, the actual distance of the point from the collar when projected.</param>
    ''' <returns>The projection component value of the point taken on the polyline.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function getProjectionComponent(ByVal h As Hole, ByVal point As Point3) As Double
        Return h.Polyline.getProjectionComponent(point)
    End Function

    ''' <summary>
    ''' Calculates the value of the projection component of a given point with respect to the given hole. Where the point projects beyond the start or end point of the given hole,
    ''' the start or end point is taken as value.
    ''' This is, for example, relevant for priming points which are projected outside of the hole, due to rounding errors.
    ''' </summary>
    ''' <param name="h">The hole the projection of which we want to find.</param>
    ''' <param name="point">The point of which we want to find the projection.</param>
    ''' <remarks>This function does the same as the getProjectionComponent function, but is specifically created for priming points, which by rounding errors could be positioned
    ''' outside of the polyline of the hole to which they belong. As the priming points should always lay within the hole, when this error occurs it is corrected by lowering or increasing
    ''' them to the start or end of the hole. This prevents the need of error checks everywhere where projection components of priming points are calculated.
    ''' </remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function getProjectionComponentInsideHole(ByVal h As Hole, ByVal point As Point3) As Double
        ' Rounding can place priming points slightly outside the hole, so the component is clamped
        ' into the range 0 to Length.
        Dim pt_comp As Double = h.Polyline.getProjectionComponent(point)
        If pt_comp < 0 Then
            Return 0
        ElseIf pt_comp > h.Polyline.Length Then
            Return h.Polyline.Length
        Else
            Return pt_comp
        End If
    End Function

    ''' <summary>
    ''' Gets the projection of a point on the polyline of a given hole.
    ''' </summary>
    ''' <param name="h">The hole to use.</param>
    ''' <param name="point">The point for which to find the projection on to the polyline of the given
    ''' hole.</param>
    ''' <returns>A projection point for the given point.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function getProjectionPoint(ByVal h As Hole, ByVal point As Point3) As Point3
        Return h.Polyline.getProjectionPoint(point)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function getProjectionPoint(ByVal h As Hole, ByVal distance As Double) As Point3
        Return h.Polyline.getProjectionPoint(distance)
    End Function
#End Region
#Region "priming delays"
    ''' <summary>
    ''' Finds a list of all timings associated with priming points in a hole.
    ''' </summary>
    ''' <param name="h">The hole of which the priming point timings should be listed.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPrimerDelayList(ByVal h As Hole) As List(Of Double)
        If h Is Nothing OrElse h.Charges Is Nothing OrElse h.Charges.Count = 0 Then Return New List(Of Double)
        ' Times are flattened across charges in charge order, and duplicates are kept.
        Dim delays = h.Charges.SelectMany(Function(c) c.primingPoints.Select(Function(pp) pp.PrimeTime))
        Return If(delays Is Nothing, New List(Of Double), delays.ToList)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPrimerDelayNumberList(ByVal h As Hole) As List(Of Double)
        If h Is Nothing OrElse h.Charges Is Nothing OrElse h.Charges.Count = 0 Then Return New List(Of Double)
        Dim delays = h.Charges.SelectMany(Function(c) c.primingPoints.Select(Function(pp) pp.GetDelayNumber))
        Return If(delays Is Nothing, New List(Of Double), delays.ToList)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPrimerDelayListInMilliseconds(ByVal h As Hole, rp As Rounding) As List(Of Double)
        Dim digits As Integer = If(rp Is Nothing, 0, rp.Digits)
        Dim to_ms_converter As UnitConverter = New TimeConverter(Time.unit.second, Time.unit.millisecond)

        '-- Collect the primer delay times in seconds.
        Dim sec_list = GetPrimerDelayList(h)

        '-- Check if the times can be converted.
        If sec_list Is Nothing OrElse sec_list.Count = 0 Then Return New List(Of Double)
        ' Values are converted from seconds to milliseconds, for example 0.025 to 25.
        Return sec_list.Select(Function(d) System.Math.Round(to_ms_converter.ConvertFromBase(d), digits)).ToList
    End Function
    ''' <summary>
    ''' Returns a list of all priming points in a hole.
    ''' </summary>
    ''' <param name="h">The hole for which to find the list.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPrimingPoints(ByVal h As Hole) As List(Of PrimingPoint)
        If h Is Nothing Then Return New List(Of PrimingPoint)
        ' Charges must not be Nothing here, unlike in GetPrimerDelayList.
        Return h.Charges.SelectMany(Function(c) c.primingPoints).ToList
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDelayTimesString(ByVal h As Hole, unique As Boolean, delimiter As Char) As String
        ' Uniqueness is tested on the values in seconds, before conversion, with a tolerance of
        ' 0.0001. A NaN time becomes an empty field, so field positions stay aligned.
        Dim times = If(unique, GetPrimerDelayList(h).Distinct(New iRing.Utilities.EqualityComparers.DoubleEqualityComparer(0.0001)), GetPrimerDelayList(h))
        Return times.Select(Function(t) Time.Convert(t, Time.unit.second, Time.unit.millisecond)).Select(Function(d) If(Double.IsNaN(d), String.Empty, d.ToString)).ToCsvString(delimiter)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDelayNumbersString(ByVal h As Hole, unique As Boolean, delimiter As Char) As String
        Dim nos = If(unique, GetPrimerDelayNumberList(h).Distinct(New iRing.Utilities.EqualityComparers.DoubleEqualityComparer(0.0001)), GetPrimerDelayNumberList(h))
        ' Delay numbers are written with 0 decimals.
        Return nos.Select(Function(d) d.FormatDecimal(0, False)).ToCsvString(delimiter)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetTimingsString(ByVal hole As Hole, ByVal rounding_provider As ZaltaLor.Common.Math.RoundingWithTrailingZeros, ByVal delay_display_type As ZaltaLor.Common.Sorting.TableSortOptions.RingDelayTypeFilter) As String

        ' Each entry pairs a time in milliseconds with a delay number. Contains uses Tuple value
        ' equality, so exact duplicates are dropped and the order of first appearance is kept.
        Dim delay_list As New List(Of Tuple(Of Double, Double))
        '-- This systems works with priming points now, rather than charges. 
        If hole.Charges IsNot Nothing AndAlso hole.Charges.Count > 0 Then
            For Each ch In hole.Charges
                If ch.primingPoints IsNot Nothing AndAlso ch.primingPoints.Count > 0 Then
                    For Each pp In ch.primingPoints
                        If Not pp Is Nothing Then
                            Dim delay_time As Double = Time.Convert(pp.PrimeTime, Time.unit.second, Time.unit.millisecond)
                            ' The delay number is NaN when there is no detonator. It is derived
                            ' from the time already converted to milliseconds.
                            Dim delay_number As Double = If(pp.Detonator Is Nothing, Double.NaN, pp.Detonator.GetDelayNumberFromDelayTime(delay_time))
                            Dim time_tuple As New Tuple(Of Double, Double)(delay_time, delay_number)
                            If Not delay_list.Contains(time_tuple) Then delay_list.Add(time_tuple)
                        End If
                    Next
                End If
            Next
        End If

        Dim timings As New Text.StringBuilder
        If delay_list.Count > 0 Then
            For Each tu In delay_list
                ' An entry with no time is skipped entirely, including its delay number.
                If Double.IsNaN(tu.Item1) Then Continue For

                ' The converter goes from milliseconds to milliseconds, so only rounding and
                ' formatting are applied here.
                Dim t_string As String = tu.Item1.FormatDecimal(New TimeConverter(Time.unit.millisecond, Time.unit.millisecond), True, rounding_provider.Digits, rounding_provider.ShowTrailingZeros, True, " "c)
                Dim dn_string As String = tu.Item2.FormatDecimal(rounding_provider.Digits, True)

                ' In DelayNumber mode, entries without a number are left out. The combined mode
                ' falls back to the time alone. Any other filter value adds nothing. Every line
                ' ends with a newline.
                If delay_display_type = ZaltaLor.Common.Sorting.TableSortOptions.RingDelayTypeFilter.DelayNumber Then
                    If Not Double.IsNaN(tu.Item2) Then timings.AppendLine(dn_string)
                ElseIf delay_display_type = ZaltaLor.Common.Sorting.TableSortOptions.RingDelayTypeFilter.DelayNumberAndTiming Then
                    If Double.IsNaN(tu.Item2) Then
                        timings.AppendLine(t_string)
                    Else
                        timings.AppendLine(String.Format(My.Resources.Strings.DNTFormat, dn_string, t_string))
                    End If
                ElseIf delay_display_type = ZaltaLor.Common.Sorting.TableSortOptions.RingDelayTypeFilter.Timing Then
                    timings.AppendLine(t_string)
                End If
            Next
        End If

        Return timings.ToString
    End Function

#End Region
#Region "Pivot Point"
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetChargeClosestToCollar(ByVal hole As Hole) As Charge
        Return GetChargeAtPoint(hole, hole.Collar, True)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetChargeClosestToToe(ByVal hole As Hole) As Charge
        Return GetChargeAtPoint(hole, hole.Toe, True)
    End Function
    ''' <summary>
    ''' Attempts to find the closest charge to a certain point in space, if it is present in the polyline.
    ''' </summary>
    ''' <param name="hole">The hole whose charges are explored.</param>
    ''' <param name="point">The point that needs to be present inside or no hole.</param>
    ''' <param name="use_nearest_if_no_intersection">When true, on no intersection, the nearest charge is returned, when false, the function will not return a charge when one is not found.</param>
    ''' <returns>The charge at the given coordinate. When no charge contains the point, the nearest charge if use_nearest_if_no_intersection is True, otherwise nothing.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetChargeAtPoint(ByVal hole As Hole, ByVal point As Point3, ByVal use_nearest_if_no_intersection As Boolean) As Charge
        ' Charges must not be Nothing.
        If hole Is Nothing OrElse hole.Charges.Count = 0 Then Return Nothing
        ' The point is clamped onto the hole, so a point beyond either end still matches the
        ' charge at that end.
        Dim component As Double = hole.getProjectionComponentInsideHole(point)

        Dim shortest_distance As Double = Double.PositiveInfinity
        Dim nearest_charge As Charge = Nothing
        For Each ch As Charge In hole.Charges
            Dim collar_comp As Double = hole.getProjectionComponentInsideHole(ch.collar)
            Dim toe_comp As Double = hole.getProjectionComponentInsideHole(ch.toe)
            ' The first charge in list order whose span holds the point wins. Both ends are
            ' inclusive, so a point on a shared boundary goes to the earlier charge. This assumes
            ' each charge's collar component is not greater than its toe component.
            If component >= collar_comp AndAlso component <= toe_comp Then Return ch
            If use_nearest_if_no_intersection Then
                ' Distance is measured along the hole axis, not in 3D. On a tie the earlier charge
                ' is kept because the test is strictly less-than.
                Dim distance_to_collar = System.Math.Abs(component - collar_comp)
                Dim distance_to_toe = System.Math.Abs(component - toe_comp)
                Dim local_min_dist = System.Math.Min(distance_to_collar, distance_to_toe)
                If local_min_dist < shortest_distance Then
                    shortest_distance = local_min_dist
                    nearest_charge = ch
                End If
            End If
        Next

        If use_nearest_if_no_intersection Then
            Return nearest_charge
        Else
            Return Nothing
        End If
    End Function
#End Region
#Region "Pivot Point & Id"
    ''' <summary>
    ''' checks the name of the hole.
    ''' </summary>
    ''' <param name="hole">The hole for which the name should be established.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetId(ByVal hole As Hole) As String
        ' A Nothing hole and an empty Id each get their own resource text.
        Return If(hole Is Nothing, My.Resources.Strings.str_Hole1, If(String.IsNullOrEmpty(hole.Id), My.Resources.Strings.str_unnamed_hole, hole.Id))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function FindPivotPoint(ByVal hole As Hole, ByVal pivots As List(Of Point3)) As Point3
        If hole Is Nothing OrElse pivots Is Nothing OrElse Not pivots.Any Then Return Nothing
        Dim closest_pivot As Point3 = Nothing
        Dim shortest_distance As Double = Double.PositiveInfinity
        For Each pivot As Point3 In pivots
            ' On equal distances the first pivot in the list is kept.
            Dim local_distance As Double = hole.Polyline.CalculateContinuousDistance(pivot)
            If local_distance < shortest_distance Then
                shortest_distance = local_distance
                closest_pivot = pivot
            End If
        Next
        Return closest_pivot
    End Function
#End Region
#Region "BlastId"
    ''' <summary>
    ''' Checks whether a hole part of a blast other than the used one.
    ''' </summary>
    ''' <param name="h">The hole to test for blast inclusion.</param>
    ''' <param name="current_blast_index">The index of the current blast, all other are checked.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function PartOfAnotherBlast(ByVal h As Hole, ByVal current_blast_index As Integer) As Boolean
        If h Is Nothing Then
            Return False
        Else
            ' -1 means a charge is in no blast. A single charge in any other blast makes this
            ' True.
            Return h.Charges.Where(Function(c) c.BlastId <> current_blast_index AndAlso c.BlastId <> -1).Count > 0
        End If
    End Function
    ''' <summary>
    ''' Returns True if the hole is part of the current blast, or is marked as part of no blast.
    ''' Returns False otherwise.
    ''' </summary>
    ''' <param name="h">The hole to test for blast inclusion or availability.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function InOrAvailableForBlast(ByVal h As Hole, ByVal current_blast_index As Integer) As Boolean
        ' Uses the default require_priming_points = True, so charges without primers do not make
        ' the hole belong to a blast.
        Return If(h Is Nothing, False, If(isInBlast(h, current_blast_index) OrElse isInBlast(h, -1), True, False))
    End Function

    ''' <summary>
    ''' Checks whether the hole id in the given blast.
    ''' </summary>
    ''' <param name="h">The hole to check.</param>
    ''' <param name="blast_id">The id of the blast to test, -1 if the hole should not be part of any blast.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function isInBlast(ByVal h As Hole, ByVal blast_id As Integer, Optional ByVal require_priming_points As Boolean = True) As Boolean
        ' A hole without charges counts as being in "no blast" (-1), but only when priming points
        ' are not required.
        If Not h Is Nothing AndAlso Not require_priming_points AndAlso blast_id = -1 AndAlso (h.Charges Is Nothing OrElse h.Charges.Count = 0) Then Return True
        If Not h Is Nothing AndAlso Not h.Charges Is Nothing AndAlso h.Charges.Count > 0 Then
            ' When priming points are required, a charge must have a primer. When they are not
            ' required, a matching BlastId alone is enough.
            Return h.Charges.Where(Function(c) (c.BlastId = blast_id AndAlso ((c.primerCount > 0 AndAlso require_priming_points) OrElse Not require_priming_points))).Count > 0
        Else
            Return False
        End If
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function isInBlast(ByVal hole As Hole) As Boolean
        If hole Is Nothing Then
            Throw New Exception(My.Resources.Strings.HoleIsEmpty)
        Else
            For Each ch As Charge In hole.Charges
                ' Throws when hole is Nothing instead of returning False.
                If ch.isInBlast() Then Return True
            Next
            Return False
        End If
    End Function

    '---- returns the list of charges with one or more priming points in them.
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetChargesWithPrimingPoints(ByVal h As Hole) As List(Of Charge)
        GetChargesWithPrimingPoints = New List(Of Charge)
        If h Is Nothing OrElse h.Charges Is Nothing OrElse h.Charges.Count = 0 Then Return GetChargesWithPrimingPoints


        '---- Only charges with a priming point IN them are included.
        GetChargesWithPrimingPoints = h.Charges.Where(Function(c) c.primingPoints.Any).ToList
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CanDelayBeChanged(ByVal hole As Hole, blast_id As Integer) As Boolean
        ' True when every charge is unassigned or in blast_id. A hole with no charges also gives
        ' True.
        Return If(hole Is Nothing, False, hole.Charges.Where(Function(c) c.BlastId <> -1 AndAlso c.BlastId <> blast_id).Count = 0)
    End Function
#End Region
#Region "editing"
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsEditable(ByVal hole As Hole) As Boolean
        ' hole must not be Nothing. Editable means it is unlocked and no charge is in a blast.
        Return Not hole.IsLocked AndAlso Not hole.isInBlast
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function SurveyedDeltaCollar(ByVal h As Hole) As Double
        If h Is Nothing OrElse h.Surveyed Is Nothing OrElse h.Planned Is Nothing Then Return Double.NaN

        Return Point3.distanceBetween(h.Surveyed.Collar, h.Planned.Collar)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function SurveyedDeltaToe(ByVal h As Hole) As Double
        If h Is Nothing OrElse h.Surveyed Is Nothing OrElse h.Planned Is Nothing Then Return Double.NaN

        Return Point3.distanceBetween(h.Surveyed.Toe, h.Planned.Toe)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function SurveyedDeltaLength(ByVal h As Hole) As Double
        ' Only the size of the length difference is returned, not whether the hole is longer or
        ' shorter.
        Return If(h Is Nothing OrElse h.Surveyed Is Nothing OrElse h.Planned Is Nothing, Double.NaN, System.Math.Abs(h.Surveyed.Length - h.Planned.Length))
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function SurveyedDeltaRotation(ByVal h As Hole) As Double
        If h Is Nothing OrElse h.Surveyed Is Nothing OrElse h.Planned Is Nothing Then Return Double.NaN

        ' This is the unsigned angle between the planned and surveyed directions, in degrees.
        Return AngleConvention.Convert(Vector3.angleBetween(h.Planned.Polyline.Direction, h.Surveyed.Polyline.Direction), AngleConvention.Unit.Radian, AngleConvention.Unit.Degree)
    End Function


#End Region
    <System.Runtime.CompilerServices.Extension()>
    Public Function TransformHole(ByVal current_hole As Hole, ByVal transformation As Matrix4) As Hole
        If current_hole Is Nothing Then Return Nothing

        Dim new_points As New List(Of Point3)
        For Each p As Point3 In current_hole.Polyline.Points
            new_points.Add(p.transform(transformation.Rows))
        Next

        Dim p_pivot As Point3 = Nothing
        ' The pivot is transformed with the same matrix, and a missing pivot stays Nothing.
        If Not current_hole.PivotPoint Is Nothing Then p_pivot = current_hole.PivotPoint.transform(transformation.Rows)

        Dim h_new As Hole = HoleFactory.NewHoleFromPolyline(current_hole.Id, new_points, current_hole.Radius, current_hole.Breakthrough, current_hole.Comments, current_hole.IsSurveyed)
        ' The lock flag is copied after construction.
        h_new.ManuallyLocked = current_hole.ManuallyLocked
        h_new.PivotPoint = p_pivot
        ' Charges are re-cut on the transformed polyline, so their positions follow the transform.
        CloneChargesFrom(h_new, current_hole)
        Return h_new
    End Function

#Region ""
    ''' <summary>
    ''' Clones charge definitions between two holes. Both holes should be congruent for this to work.
    ''' </summary>
    ''' <param name="target_hole"></param>
    ''' <param name="source_hole"></param>
    ''' <remarks>This is used to clone the charge definitions from the hole definition to the planned hole</remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub CloneChargesFrom(ByVal target_hole As Hole, ByVal source_hole As Hole)
        ' A source with no charges leaves the target's charges untouched. Otherwise they are
        ' cleared before copying.
        If source_hole Is Nothing Then Exit Sub

        '---- If there are no charges in the source hole it is likely because the source hole is the hole definition. Assume that the target hole does have charges.
        If target_hole Is Nothing OrElse source_hole.Charges Is Nothing OrElse source_hole.Charges.Count = 0 Then Exit Sub
        target_hole.Charges.Clear()
        For Each ch_source As Charge In source_hole.Charges
            ' Each charge is re-cut from the target polyline using the source From and To
            ' distances. The holes must have matching lengths for the charges to land in the same
            ' place.
            Dim p As Polyline = CloneSection(target_hole.Polyline, ch_source.From, ch_source.To)
            Dim ch_target As New Charge(p, ch_source.Explosive, ch_source.Radius)
            ' Charges 0.001 long or shorter are not added to the target hole.
            If ch_target.length > 0.001 Then target_hole.addCharge(ch_target)
            For Each pp In ch_source.primingPoints
                Dim new_pp As PrimingPoint = PrimingPointExtensions.Clone(pp, Nothing)
                ' The back-reference is repointed to the new charge, so the clone does not refer
                ' to the source charge.
                new_pp.Charge = ch_target
                ch_target.primingPoints.Add(new_pp)
            Next
        Next
    End Sub


    <System.Runtime.CompilerServices.Extension()>
    Public Sub CloneChargesOnTo(ByVal target_hole As Hole, ByVal source_hole As Hole)
        ' The target is cleared before the source is checked. A source with Nothing charges leaves
        ' the target empty. Neither hole may be Nothing.
        target_hole.Charges.Clear()
        If source_hole.Charges Is Nothing Then Exit Sub

        If source_hole.Charges.Count > 0 Then
            For Each ch As Charge In source_hole.Charges
                ' Charges are cloned whole. They are not re-cut and not filtered by length, and
                ' they are added straight to Charges.
                Dim new_charge = ChargeExtensions.Clone(ch, target_hole)

                target_hole.Charges.Add(new_charge)
            Next
        End If
    End Sub
#End Region
End Module
End Namespace
