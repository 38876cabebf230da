Option Strict On
Option Explicit On


Namespace Common.Math.Geometry

    ''' <summary>
    ''' Inputs are Single-precision PointF, but every distance is returned as Double.
    ''' </summary>
    Public Module Distances

        ''' <summary>
        ''' Gets the distance between two points.
        ''' </summary>
        ''' <param name="point1">The first point.</param>
        ''' <param name="point2">The second point.</param>
        ''' <returns>The distance between the two points.</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function DistanceBetween(point1 As PointF, point2 As PointF) As Double
            ' Pow(x, 0.5) is the square root. For example, (0,0) to (3,4) gives Sqrt(9 + 16) = 5.
            Return System.Math.Pow(System.Math.Pow(CDbl(point2.X - point1.X), 2) + System.Math.Pow(CDbl(point2.Y - point1.Y), 2), 0.5)
        End Function

        ''' <summary>
        ''' Gets the distance between the point and the line along the shortest path.
        ''' </summary>
        ''' <param name="point">The point.</param>
        ''' <param name="line">The line.</param>
        ''' <returns>The distance between the point and the line along the shortest path.</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function DistanceBetween(point As PointF, line As LineF) As Double
            Dim v As VectorF
            Dim slope, yIntercept As Single
            Dim distance As Double
            Dim closest As PointF

            ' v is the unit vector from line.Direction.Perp(). Both slope and yIntercept below are
            ' taken from v, not from line.Direction.
            v = line.Direction
            v = v.Perp()
            v = v.Norm()

            ' Closest point on line to 'point' has point - point.X * line.Direction.X.  (Replace X with Y for y coordinate).
            ' In order to turn direction into a line we can write it as y = a * x + b.
            ' Solving for b we get b = y - a * x.  Use the closest point to solve for b
            ' and the point on the line with the x coordinate of 'point' to solve for y.
            slope = -v.X / v.Y ' Slope of the line, taken from its normal
            ' Single division by zero yields Infinity or NaN rather than throwing. The
            ' IsNaN/IsInfinity check below relies on that.
            yIntercept = line.Point.Y - line.Point.X * slope ' y-intercept

            ' Deal with vertical lines
            If Double.IsNaN(slope) OrElse Double.IsInfinity(slope) Then
                ' When v.Y is zero, the distance is just the horizontal gap. For example, point
                ' (5,2) with line.Point.X = 1 gives 4.
                closest = New PointF(line.Point.X, point.Y)
                distance = DistanceBetween(closest, point)
                Return distance
            End If

            ' Use the formula from wikipedia:
            ' distance = Math.Abs(A * x1 + B * y1 + C) / Math.Sqrt(A * A + B * B);

            distance = System.Math.Abs(slope * point.X - point.Y + yIntercept) / System.Math.Sqrt(System.Math.Pow(slope, 2) + 1)

            Return distance
        End Function

        ''' <summary>
        ''' Gets the distance between the point and the line segment along the shortest path.
        ''' </summary>
        ''' <param name="point">The point.</param>
        ''' <param name="line">The linesegment.</param>
        ''' <returns>The distance between the point and the line segment along the perpendicular,
        ''' or <see cref="Double.PositiveInfinity"/> if the perpendicular does not meet the segment.</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function DistanceBetween(point As PointF, line As LineSegmentF) As Double
            Dim v, perpendicular As VectorF
            Dim slope, yIntercept, perpSlope, perpIntercept As Single
            Dim distance As Double
            Dim closest As PointF

            v = line.Vector()
            v = v.Norm()

            ' Rounding to 5 decimals turns a near-zero X such as 0.000001 into exactly 0. The
            ' slope then becomes infinite and takes the axis-aligned branch instead of a huge
            ' finite value.
            slope = CSng(System.Math.Round(v.Y, 5) / System.Math.Round(v.X, 5)) ' Slope of the segment
            yIntercept = line.P1.Y - line.P1.X * slope ' y-intercept of the segment

            perpendicular = line.Vector()
            perpendicular = perpendicular.Perp()
            perpendicular = perpendicular.Norm()

            perpSlope = CSng(System.Math.Round(perpendicular.Y, 5) / System.Math.Round(perpendicular.X, 5)) ' Slope of the perpendicular
            perpIntercept = point.Y - point.X * perpSlope ' y-intercept of the perpendicular through 'point'

            ' Deal with horizontal and vertical lines
            If Double.IsNaN(perpSlope) OrElse Double.IsInfinity(perpSlope) Then
                ' The foot of the perpendicular keeps point.X and takes the y of P1.
                closest = New PointF(point.X, line.P1.Y)
            ElseIf Double.IsNaN(slope) OrElse Double.IsInfinity(slope) Then
                ' The foot keeps point.Y and takes the x of P1.
                closest = New PointF(line.P1.X, point.Y)
            Else
                ' This solves slope*x + yIntercept = perpSlope*x + perpIntercept. For example,
                ' slope 1, intercept 0 and perpSlope -1 through (0,2) give x = (0 - 2) / (-1 - 1)
                ' = 1, y = 1, distance Sqrt(2).
                Dim tempX As Single = (yIntercept - perpIntercept) / (perpSlope - slope)
                Dim tempY As Single = slope * tempX + yIntercept
                closest = New PointF(tempX, tempY)
            End If

            ' Whether the foot counts as on the segment is decided by LineSegmentF.Contains. A
            ' foot past either end does not fall back to the nearest endpoint.
            If line.Contains(closest) Then
                distance = DistanceBetween(point, closest)
                Return distance
            End If

            ' PositiveInfinity marks "the perpendicular misses the segment". It still works with
            ' Min comparisons, but callers must test for it before doing arithmetic.
            distance = Double.PositiveInfinity

            Return distance
        End Function

        ''' <summary>
        ''' Gets the signed distance between <paramref name="point1"/> and <paramref name="point2"/>.
        ''' </summary>
        ''' <param name="point1">The point on the line.</param>
        ''' <param name="point2">The other point.</param>
        ''' <param name="line_vec">A vector defining the direction of the line.</param>
        ''' <returns>If <paramref name="point2"/> has a greater X coordinate than <paramref name="point1"/>,
        ''' or the same X coordinate and a greater Y coordinate, returns a positive number.
        ''' Otherwise, it returns a nonpositive number.</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function DistanceLeftOrRight(point1 As PointF, point2 As PointF, line_vec As VectorF) As Double
            Dim distance As Double
            Dim ray As VectorF

            ray = New VectorF(point2.X - point1.X, point2.Y - point1.Y)

            distance = System.Math.Pow(System.Math.Pow(CDbl(point2.X - point1.X), 2) + System.Math.Pow(CDbl(point2.Y - point1.Y), 2), 0.5)

            Dim sine As Integer

            ' The sign depends only on where point2 lies relative to point1. For example, from
            ' (0,0): (3,4) gives 5, (0,4) gives 4, (-3,4) gives -5, and coincident points give 0.
            If ray.X > 0 OrElse ray.X = 0 AndAlso ray.Y > 0 Then
                sine = 1
            Else
                sine = -1
            End If

            Dim result As Double = sine * distance

            Return result
        End Function

        ''' <summary>
        ''' Gets the distance between this point and the line, signed by the position of the point
        ''' relative to its projection onto the line.
        ''' </summary>
        ''' <param name="point">The point.</param>
        ''' <param name="line">The line.</param>
        ''' <returns>The signed distance between the point and the line.</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function DistanceLeftOrRight(point As PointF, line As LineF) As Double
            Dim direction_vector, line_vector, adjusted_vector As VectorF
            Dim direction_slope, direction_intercept, slope, y_intercept As Single
            Dim closest, intersection_point As PointF
            Dim passesVerticallyThroughPoint As Boolean

            direction_vector = line.Direction
            ' Any component below 0.0005 rounds to exactly 0 at 3 decimals (0.0003 becomes 0). A
            ' nearly axis-aligned direction therefore yields a slope of exactly 0 or infinity.
            If _singleIsZero(direction_vector) Then
                direction_vector = New VectorF(CSng(System.Math.Round(line.Direction.X, 3)), CSng(System.Math.Round(line.Direction.Y, 3)))
            End If
            ' A vertical direction gives an infinite direction_slope here without throwing.
            direction_slope = direction_vector.Y / direction_vector.X
            closest = line.Point
            ' This is b = y - m*x through line.Point.
            direction_intercept = closest.Y - direction_slope * line.Point.X

            ' line_vector is the direction from 'point' to the intersection point of the perpendicular and the line
            line_vector = line.Direction
            line_vector = line_vector.Perp()
            line_vector = line_vector.Norm()
            adjusted_vector = direction_vector.Perp()
            adjusted_vector = adjusted_vector.Norm()

            ' This code is highly susceptible to Rounding errors.
            If _singleIsZero(line_vector) Then
                ' The replacement normal is built from the already rounded direction, so both
                ' slopes agree on which axis is exact.
                line_vector = New VectorF(CSng(System.Math.Round(adjusted_vector.X, 3)), CSng(System.Math.Round(adjusted_vector.Y, 3)))
            End If

            slope = line_vector.Y / line_vector.X
            y_intercept = point.Y - point.X * slope

            ' Deal with horizontal and vertical lines.
            ' If the line is horizontal, the intersection point has the same y-coordinate as the line.
            If Double.IsNaN(slope) OrElse Double.IsInfinity(slope) Then
                intersection_point = New PointF(point.X, closest.Y)
                ' The foot keeps point.X and takes the line's y at line.Point.
                Return DistanceLeftOrRight(intersection_point, point, direction_vector)
            End If

            ' A normal slope of exactly 0 sends the foot to line.Point.X at point.Y. The rounding
            ' above is what makes nearly vertical lines reach this case.
            passesVerticallyThroughPoint = slope = 0

            If passesVerticallyThroughPoint Then
                intersection_point = New PointF(closest.X, point.Y)
                Return DistanceLeftOrRight(intersection_point, point, direction_vector)
            End If

            ' This is the same line-line intersection as in the segment overload, here between the
            ' line and the normal through point.
            Dim tempX As Single = (y_intercept - direction_intercept) / (direction_slope - slope)
            Dim tempY As Single = tempX * slope + y_intercept
            intersection_point = New PointF(tempX, tempY)

            ' The foot is passed first and point second. The result is positive when point lies at
            ' greater X than the foot, or directly above it, and swapping the arguments flips the
            ' sign.
            Return DistanceLeftOrRight(intersection_point, point, direction_vector)
        End Function

        ''' <summary>
        ''' This returns True when either component is small, meaning the vector is nearly
        ''' axis-aligned, not necessarily of zero length.
        ''' </summary>
        Private Function _singleIsZero(vector As VectorF) As Boolean
            Return If(System.Math.Abs(vector.X) < 0.0005 OrElse System.Math.Abs(vector.Y) < 0.0005, True, False)
        End Function

        ''' <summary>
        ''' Gets the distance of the point from the line.  If the point is *Above* the line than a positive distance is returned.  If the point is below the line, a negative distance is returned.
        ''' <para>
        ''' Note that this method is roughly the opposite of DistanceLeftOrRight
        ''' </para>
        ''' </summary>
        ''' <param name="point">The point.</param>
        ''' <param name="line">The line.</param>
        ''' <returns>The signed distance between the point and the line.</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function DistanceAboveOrBelow(point As PointF, line As LineF) As Double
            Dim direction_vector, line_vector, adjusted_vector As VectorF
            Dim direction_slope, direction_intercept, slope, y_intercept As Single
            Dim closest, intersection_point As PointF
            Dim passesVerticallyThroughPoint As Boolean

            direction_vector = line.Direction
            If _singleIsZero(direction_vector) Then
                direction_vector = New VectorF(CSng(System.Math.Round(line.Direction.X, 3)), CSng(System.Math.Round(line.Direction.Y, 3)))
            End If
            direction_slope = direction_vector.Y / direction_vector.X
            closest = line.Point
            direction_intercept = closest.Y - direction_slope * line.Point.X

            ' line_vector is the direction from 'point' to the intersection point of the perpendicular and the line
            line_vector = line.Direction
            line_vector = line_vector.Perp()
            line_vector = line_vector.Norm()
            adjusted_vector = direction_vector.Perp()
            adjusted_vector = adjusted_vector.Norm()

            ' This code is highly susceptible to Rounding errors.
            If _singleIsZero(line_vector) Then
                line_vector = New VectorF(CSng(System.Math.Round(adjusted_vector.X, 3)), CSng(System.Math.Round(adjusted_vector.Y, 3)))
            End If

            slope = line_vector.Y / line_vector.X
            y_intercept = point.Y - point.X * slope

            ' Deal with horizontal and vertical lines.
            ' If the line is horizontal, the intersection point has the same y-coordinate as the line.
            If Double.IsNaN(slope) OrElse Double.IsInfinity(slope) Then
                intersection_point = New PointF(point.X, closest.Y)
                ' The foot comes first, so a positive result means point lies above its projection
                ' on the line.
                Return DistanceAboveOrBelow(intersection_point, point)
            End If

            passesVerticallyThroughPoint = slope = 0

            If passesVerticallyThroughPoint Then
                intersection_point = New PointF(closest.X, point.Y)
                ' For a vertical line, the foot shares point.Y, so the sign comes from the X
                ' comparison in the two-point overload.
                Return DistanceAboveOrBelow(intersection_point, point)
            End If

            Dim tempX As Single = (y_intercept - direction_intercept) / (direction_slope - slope)
            Dim tempY As Single = tempX * slope + y_intercept
            intersection_point = New PointF(tempX, tempY)

            ' The result is positive when point is above the foot, or level with it and at smaller
            ' X.
            Return DistanceAboveOrBelow(intersection_point, point)
        End Function

        ''' <summary>
        ''' Gets the signed distance between point1 and point2.  The distance is positive if point2 has a greater
        ''' y-coordinate than point1, or the same y-coordinate and a smaller x-coordinate; otherwise it is nonpositive.
        ''' </summary>
        ''' <param name="point1">The first point.</param>
        ''' <param name="point2">The second point.</param>
        ''' <returns>The signed distance between the two points.</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function DistanceAboveOrBelow(point1 As PointF, point2 As PointF) As Double
            Dim ray As VectorF
            Dim distance As Double
            ray = New VectorF(point2.X - point1.X, point2.Y - point1.Y)
            distance = System.Math.Pow(System.Math.Pow(CDbl(point2.X - point1.X), 2) + System.Math.Pow(CDbl(point2.Y - point1.Y), 2), 0.5)

            Dim sine As Integer

            ' For example, from (0,0): (1,3) gives about 3.16, (-2,0) gives 2, (2,0) gives -2, and
            ' (0,-3) gives -3.
            If ray.Y > 0 OrElse ray.Y = 0 AndAlso ray.X < 0 Then
                sine = 1
            Else
                sine = -1
            End If

            Dim result As Double = sine * distance

            Return result
        End Function

    End Module
End Namespace
