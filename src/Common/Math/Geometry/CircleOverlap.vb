Imports ZaltaLor.Common.Math.NumericalMethods

Namespace Common.Math.Geometry
''' <summary>
''' Functions used to calculated the area of overlap between two circles.
''' </summary>
Public Class CircleOverlap
    ''' <summary>
    ''' Calculates the length of the cord lying on circle R1, and seperated from circle R2 by distance d.
    ''' </summary>
    ''' <param name="R1">Radius of circle 1</param>
    ''' <param name="R2">Radius of circle 2</param>
    ''' <param name="d">Distance between centers of 1 and 2</param>
    ''' <returns>Cord length cut from circle 1</returns>
    Public Shared Function CordLength(ByVal R1 As Double, ByVal R2 As Double, ByVal d As Double) As Double

        Dim a, b, c As Double
        a = -d + R1 + R2
        b = d - R1 + R2
        c = d + R1 - R2

        ' Common chord length of two crossing circles, e.g. R1 = R2 = 1 and d = 1 gives Sqrt(1 * 1
        ' * 1 * 3) / 1 = 1.732. d = 0 divides by zero. When one circle lies inside the other, a
        ' factor goes negative and Sqrt returns NaN.
        Return System.Math.Sqrt(a * b * c * (d + R1 + R2)) / d
    End Function

    ''' <summary>
    ''' Calculates the area cut out of circle with radius  r by a straight cord of length a whose centerpoint is a distance d from
    ''' </summary>
    ''' <param name="R">Radius of circle</param>
    ''' <param name="a">Length of cord</param>
    ''' <param name="s">Distance of cord center from circle center</param>
    ''' <returns></returns>
    Public Shared Function CordArea(ByVal R As Double, ByVal a As Double, ByVal s As Double) As Double
        ' Sector area minus the triangle area by Heron's formula, where s is the half-perimeter of
        ' the triangle made by two radii and the chord. Asin caps the sector at half a circle.
        ' Example: R = 1, a = 1.732 gives 1.047 - 0.433 = 0.614.
        Return R ^ 2 * System.Math.Asin(a / (2 * R)) - System.Math.Sqrt(s * (s - a) * (s - R) ^ 2)
    End Function

    ''' <summary>
    ''' Calculates the area of overlap between two circles of radii r1 and r2 and whose centers are displaced by distance d.
    ''' </summary>
    ''' <param name="R1">Radius of circle 1</param>
    ''' <param name="R2">Radius of circle 2</param>
    ''' <param name="d">Distance between the centers of circles 1 and 2</param>
    ''' <returns>The area of overlap between circles</returns>
    Public Shared Function AreaOverlap(ByVal R1 As Double, ByVal R2 As Double, ByVal d As Double) As Double

        Dim cordLen As Double
        Dim overlapArea As Double
        Dim s1 As Double
        Dim s2 As Double
        ' Touching or separated circles give zero and never reach CordLength's negative factors.
        Dim noScrapMode As Boolean = (d >= R1 + R2)

        If noScrapMode Then
            overlapArea = 0.0
        ElseIf d <= System.Math.Abs(R1 - R2) Then
            ' One circle lies wholly inside the other, so the overlap is the smaller circle.
            overlapArea = AreaCircle(System.Math.Min(R1, R2))
        Else
            cordLen = CordLength(R1, R2, d)

            ' Half-perimeters for CordArea, since each triangle has sides R, R and the chord.
            s1 = (cordLen + 2 * R1) / 2
            s2 = (cordLen + 2 * R2) / 2

            overlapArea = CordArea(R1, cordLen, s1) + CordArea(R2, cordLen, s2)
            ' When the chord passes beyond a circle's center, that circle's part exceeds half a circle.
            If d ^ 2 + R1 ^ 2 < R2 ^ 2 Then
                overlapArea += AreaCircle(R1) - 2 * CordArea(R1, cordLen, s1)
            ElseIf d ^ 2 + R2 ^ 2 < R1 ^ 2 Then
                overlapArea += AreaCircle(R2) - 2 * CordArea(R2, cordLen, s2)
            End If
        End If

        Return overlapArea
    End Function

    ''' <summary>
    ''' Calculates the area of a circle of radius R
    ''' </summary>
    ''' <param name="R">Radius of circle</param>
    ''' <returns></returns>
    Public Shared Function AreaCircle(ByVal R As Double) As Double
        Return System.Math.PI * R ^ 2
    End Function

    ''' <summary>
    ''' Finds the percent overlap between two circles of radii r1 and r2 whose centers are displaced by distance d.
    ''' </summary>
    ''' <param name="radius1">Radius of circle 1</param>
    ''' <param name="radius2">Radius of circle 2</param>
    ''' <param name="spacing">Distane between the centers of circles 1 and 2</param>
    ''' <returns>The area of overlap between circles</returns>
    Public Shared Function CalculateOverlapRatio(ByVal radius1 As Double, ByVal radius2 As Double, ByVal spacing As Double) As Double

        Dim retval As Double
        Dim circleArea1 As Double
        Dim circleArea2 As Double
        Dim overlapArea As Double
        Dim noScrapMode As Boolean = (spacing >= radius1 + radius2)
        Dim zeroSpacing As Boolean = (spacing = 0)

        If noScrapMode Then
            retval = 0.0
        ElseIf zeroSpacing Then
            retval = (System.Math.Min(radius1, radius2) / System.Math.Max(radius1, radius2)) ^ 2
        Else
            'Calculate the circle overlap
            circleArea1 = AreaCircle(radius1)
            circleArea2 = AreaCircle(radius2)

            overlapArea = AreaOverlap(radius1, radius2, spacing)

            ' Overlap divided by the union of both circles. Example: R = 1, d = 1 gives 1.228 /
            ' (6.283 - 1.228) = 0.243.
            retval = overlapArea / (circleArea1 + circleArea2 - overlapArea)
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Solves for the area of overlap between two circles given the overlap ratio and the areas of the two circles.
    ''' </summary>
    ''' <param name="overlapRatio">Ratio of overlap area of circles to area of smallest circle by area.</param>
    ''' <param name="areaR1">Area of circle 1</param>
    ''' <param name="areaR2">Area of circle 2</param>
    ''' <returns></returns>
    Public Shared Function OverlapAreaFromPercentOverlap(ByVal overlapRatio As Double, ByVal areaR1 As Double, ByVal areaR2 As Double) As Double

        Dim retval As Double

        If overlapRatio <= 0.0# Then
            'There's no overlap whatsoever
            retval = 0
        ElseIf overlapRatio > 1.0# Then
            ' A ratio above 1 is clamped to the larger circle's area.
            retval = System.Math.Max(areaR1, areaR2)
        Else
            Dim num As Double               'Numerator in equation for area overlap
            Dim den As Double               'Denominator in equation for area overlap
            ' This inverts CalculateOverlapRatio's overlap-over-union ratio. Example: 0.243 with
            ' both areas at pi gives 0.243 * 6.283 / 1.243 = 1.228.
            num = overlapRatio * areaR1 + overlapRatio * areaR2
            den = 1 + overlapRatio
            retval = num / den
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Represents the function z=f(r, d).
    ''' </summary>
    ''' <param name="x">The radius of circles being compared.</param>
    ''' <param name="parameters">An array containing d, the separation of the circles, -> For negative separation, overlaps will show positive results. Don't do that.</param>
    ''' <returns>Returns f(r, d), the overlap between circles as a function of both radius and separation.</returns>
    Public Shared Function TargetFunc(ByVal x As Double, ByVal ParamArray parameters() As Double) As Double

        Dim retval As Double

        ' Both circles get radius x, and parameters(0) is the spacing being fitted.
        retval = AreaOverlap(x, x, parameters(0))

        Return retval
    End Function

    ''' <summary>
    ''' Back-calculates the intended circle separation based on a desired ratio of overlap and the radius of the scrap under consideration
    ''' </summary>
    ''' <param name="targetOverlap">Overlap % of scrap under consideration</param>
    ''' <param name="radius">Approximate radius of scrap under consideration</param>
    ''' <returns>Physical separation between wafers that should produce the desired overlap scrap %</returns>
    Public Shared Function CalculateDistanceFromTargetOverlap(ByVal targetOverlap As Double, ByVal radius As Double) As Double

        Dim results As Double
        Dim noOverlap As Boolean = (targetOverlap <= 0.0)

        If noOverlap Then
            ' 2 * radius is the smallest spacing with zero overlap.
            results = radius * 2
        Else
            Dim areaTarget As Double
            Dim guessPoint As Point2
            areaTarget = OverlapAreaFromPercentOverlap(targetOverlap, AreaCircle(radius), AreaCircle(radius))
            guessPoint = New Point2(radius, areaTarget)

            ' Fits one coefficient, the spacing, to a single point using numerical derivatives.
            ' For targets between 0 and 1 the start lies between radius and 2 * radius, where
            ' overlap still changes with spacing.
            Dim bf As New BestFit(New FittableFunctions.FittableFunction(AddressOf TargetFunc), {guessPoint}, {radius * (1 + targetOverlap)})
            Dim solution As List(Of Double)
            solution = bf.Fit()
            results = solution(0)
        End If

        Return results
    End Function
End Class
End Namespace
