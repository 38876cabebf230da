Option Strict On

#Region "Imports"

Imports System.Drawing
Imports ZaltaLor.Common.Math.Geometry
Imports System.Collections.Generic

#End Region

Namespace Common.Math.Geometry

    ''' <summary>
    ''' Represents a straight line segment defined by a pair of vertices.
    ''' </summary>
    Public Structure LineSegmentF
        Implements IEquatable(Of LineSegmentF)

        ''' <summary>
        ''' Tolerance of 1e-9, matching the literal used for the parallel test in Intersection and
        ''' InstersectionPoint.
        ''' </summary>
        Private Const Epsilon As Double = 0.000000001

#Region "Members and Code for Custom Properties"
        ' Some helpers to store data needed for internal calculations and to provide access to members that need more complex
        ' or costly algorithms to be acquired but that have to be ready for multiple calls.

        Public Property P1 As System.Drawing.PointF
        Public Property P2 As System.Drawing.PointF

        ' Use this one to store custom data during program execution
        Public Property Tag As Object

#End Region

        ''' <summary>
        ''' Represents a null LineSegment. 
        ''' Methods like <see cref="GetOverlappingSegment">GetOverlappingSegment</see> return 
        ''' this value if no overlapping segment is found .
        ''' </summary>
        Public Shared ReadOnly Property NullSegment() As LineSegmentF
            Get
                ' NaN coordinates never compare equal, so test for this value with IsNull rather
                ' than with the = operator.
                Return New LineSegmentF(New System.Drawing.PointF(Single.NaN, Single.NaN), New System.Drawing.PointF(Single.NaN, Single.NaN))
            End Get
        End Property

        ''' <summary>
        ''' True if segment is null (i.e. is set to <see cref="NullSegment">NullSegment</see>).
        ''' </summary>
        Public ReadOnly Property IsNull() As Boolean
            Get
                ' A segment counts as null as soon as either endpoint fails IsValid with the 1e9
                ' bound.
                Return Not iRing.Utilities.Extensions.SystemGraphics.PointFExtensions.IsValid(P1, 1000000000.0) OrElse Not iRing.Utilities.Extensions.SystemGraphics.PointFExtensions.IsValid(P2, 1000000000.0)
            End Get
        End Property

        Public Sub New(ByVal p1 As System.Drawing.PointF, ByVal p2 As System.Drawing.PointF)
            Me.P1 = p1
            Me.P2 = p2
        End Sub

#Region "Properties & Functions"

        ''' <summary>
        ''' returns the calculated rectangle, having a border  P1 -> P2 with a given offset
        ''' </summary>
        ''' <param name="rad"></param>
        ''' <returns></returns>
        Public Function getBox(ByVal rad As Single) As System.Drawing.PointF()
            'Get Normal
            Dim normal As VectorF
            ' Corners are offset by rad along the unit normal, so the box is 2*rad wide. For
            ' (0,0)-(10,0) with rad 2 the corners lie at y = -2 and y = 2.
            Dim perp As VectorF
            perp = Me.Vector.Perp
            normal = perp.Norm
            ' extended points
            Return New PointF() _
            { _
                P1 - rad * normal, _
                P1 + rad * normal, _
                P2 + rad * normal, _
                P2 - rad * normal _
            }
        End Function
        ''' <summary>
        ''' Calculates the distance from this Line Segment to the
        ''' given point p.
        ''' </summary>
        ''' <param name="p"></param>
        ''' <returns></returns>
        Public Function distanceTo(ByVal p As System.Drawing.PointF) As Single
            ' Projects p onto the unit direction. Points beyond either end measure to that
            ' endpoint, the rest measure perpendicular to the line. For (0,0)-(10,0), p (5,3)
            ' gives 3 and p (13,4) gives 5, measured to P2.
            Dim dist As Single
            Dim v1 As VectorF
            Dim v1Norm As VectorF
            Dim maxDist, minDist As Single
            If IsDegenerate() Then
                v1 = VectorF.FromDifferenceOf(p, P1)
                Return v1.Length()
            End If
            v1 = VectorF.FromDifferenceOf(P2, P1)
            v1Norm = CType(v1.Norm(), VectorF)

            '  Check extremes
            maxDist = v1Norm.dot(P2)
            minDist = v1Norm.dot(P1)

            If v1Norm.dot(p) >= maxDist Then
                ' Too close to P2, use P2 as reference
                v1 = VectorF.FromDifferenceOf(p, P2)
                dist = v1.Length()
            ElseIf v1Norm.dot(p) <= minDist Then
                ' Too close to P1, use P1 as reference
                v1 = VectorF.FromDifferenceOf(p, P1)
                dist = v1.Length()
            Else
                ' Not in extremes
                Dim v1Perp As VectorF

                v1Perp = CType(v1Norm.Perp(), VectorF)

                ' Distance from p to this Segment
                dist = System.Math.Abs(v1Perp.dot(VectorF.FromDifferenceOf(P1, p)))
            End If

            Return dist
        End Function

        ''' <summary>
        ''' The length of the segment
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public ReadOnly Property Length() As Double
            Get
                ' Euclidean length in Double precision.
                Return System.Math.Sqrt(System.Math.Pow(P1.X - P2.X, 2) + System.Math.Pow(P1.Y - P2.Y, 2))
            End Get
        End Property

        Public Shared Operator =(ByVal s1 As LineSegmentF, ByVal s2 As LineSegmentF) As Boolean
            ' Direction does not matter: P1-P2 equals P2-P1. Points are compared exactly, with no
            ' tolerance.
            Return s1.P1 = s2.P1 AndAlso s1.P2 = s2.P2 OrElse s1.P1 = s2.P2 AndAlso s1.P2 = s2.P1
        End Operator

        Public Shared Operator <>(ByVal s1 As LineSegmentF, ByVal s2 As LineSegmentF) As Boolean
            Return Not s1 = s2
        End Operator

        Public Overloads Shared Function Equals(ByVal s1 As LineSegmentF, ByVal s2 As LineSegmentF) As Boolean
            Return s1 = s2
        End Function

        Public Overloads Function Equals(ByVal s As LineSegmentF) As Boolean Implements IEquatable(Of ZaltaLor.Common.Math.Geometry.LineSegmentF).Equals
            Return Equals(Me, s)
        End Function

        Public Overloads Overrides Function GetHashCode() As Integer
            ' The hash uses only the length, so segments that compare equal, including reversed
            ' ones, always share a hash.
            Return iRing.Utilities.HashCodes.CreateHashCode(Me.Length)
        End Function


        Public Function Vector() As VectorF
            Return VectorF.FromDifferenceOf(P2, P1)
        End Function

        Public Function IsDegenerate() As Boolean
            Return P1.X = P2.X AndAlso P1.Y = P2.Y
        End Function

        ''' <summary>
        ''' t is a distance along the segment in coordinate units, not a 0..1 fraction. It is
        ''' clamped to the endpoints: for (0,0)-(10,0), t = 4 gives (4,0) and t = 12 gives P2.
        ''' </summary>
        Public Function getPointAt(ByVal t As Double) As System.Drawing.PointF
            Dim v1, v1Norm As VectorF
            If t >= Length Then
                Return P2
            ElseIf t <= 0 Then
                Return P1
            End If
            v1 = Me.Vector
            v1Norm = v1.Norm()

            ' Safe check, segment P1-P2 is null
            If Double.IsNaN(v1Norm.X) OrElse Double.IsNaN(v1Norm.Y) Then
                ' Cannot tell which point is on Segment, t is meaningless, return P1
                Return P1
            End If
            Return P1 + t * v1Norm
        End Function

#End Region

#Region "Shared Functions"

        ''' <summary>
        ''' Touching endpoints count as intersecting because both parameter bounds are inclusive.
        ''' Collinear overlapping segments also return True.
        ''' </summary>
        Public Shared Function Intersection(ByVal seg1 As LineSegmentF, ByVal seg2 As LineSegmentF) As Boolean

            Dim bIsLogiciallyTheSame As Boolean = seg1 = seg2

            If bIsLogiciallyTheSame Then
                Return True
            End If

            If seg1.P1 = seg2.P2 AndAlso seg1.P2 = seg2.P1 Then
                Return True
            End If

            Dim dr1 As Double = seg1.P2.X - seg1.P1.X
            Dim ds1 As Double = seg1.P2.Y - seg1.P1.Y

            Dim dr2 As Double = seg2.P2.X - seg2.P1.X
            Dim ds2 As Double = seg2.P2.Y - seg2.P1.Y

            Dim deltaPX As Double = seg2.P1.X - seg1.P1.X
            Dim deltaPY As Double = seg2.P1.Y - seg1.P1.Y

            ' NUM/DEN is the parameter along seg1 where the lines meet. It is compared with 0 and
            ' DEN instead of dividing, and the sign branches keep the inequalities right for
            ' negative DEN.
            Dim NUM As Double = ds2 * deltaPX - dr2 * deltaPY

            ' DEN is the cross product of both directions; a magnitude up to 1e-9 is treated as
            ' parallel.
            Dim DEN As Double = dr1 * ds2 - ds1 * dr2

            If DEN > 0.000000001 Then
                If NUM < 0 OrElse NUM > DEN Then Return False
            ElseIf DEN < -0.000000001 Then
                If NUM > 0 OrElse NUM < DEN Then Return False
            Else
                'Ohne weitere Überprüfung jedoch kein Ergebnis nicht exakt
                'übereinanderliegender, paralleler Linien: 'sich überschneiden = true/false?

                'Folgende Überprüfungen sind notwendig um zu erkennen, ob die Strecken sich schneiden:
                If iRing.Utilities.Extensions.SystemGraphics.PointFExtensions.IsColinear(seg1.P1, seg2.P1, seg2.P2, 0.0001) Then 'Ist p1 sowohl von seg1 und seg2 auf einer Linie?
                    ' Parallel and on one line: they intersect only if some endpoint lies on the
                    ' other segment.
                    If Not (seg1.Contains(seg2.P1) OrElse seg1.Contains(seg2.P2) OrElse seg2.Contains(seg1.P1) OrElse _
                                            seg2.Contains(seg1.P2)) Then 'sehen die Verhältnisse von seg1 und seg2 so aus, dass es keine Überschneidung gibt?

                        Return False
                    End If
                Else
                    Return False
                End If
                Return True
            End If

            ' NUM2/DEN is the matching parameter along seg2. The parallel case has already
            ' returned, so DEN is not zero here.
            Dim NUM2 As Double = ds1 * deltaPX - dr1 * deltaPY

            If DEN > 0 Then
                If NUM2 < 0 OrElse NUM2 > DEN Then Return False
            ElseIf DEN < 0 Then
                If NUM2 > 0 OrElse NUM2 < DEN Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns a NaN point when the segments do not meet, and also for near-parallel ones,
        ''' including collinear overlaps that Intersection accepts.
        ''' </summary>
        Public Shared Function InstersectionPoint(ByVal seg1 As LineSegmentF, ByVal seg2 As LineSegmentF) As System.Drawing.PointF
            Dim dx1, dy1, dx2, dy2, dx3, dy3, den, t1, t2 As Single
            If Intersection(seg1, seg2) Then
                dx1 = seg1.P1.X * seg1.P2.Y - seg1.P1.Y * seg1.P2.X 'x12
                dy1 = seg2.P1.X * seg2.P2.Y - seg2.P1.Y * seg2.P2.X 'x34
                dx2 = seg1.P1.X - seg1.P2.X  'x1-x2
                dy2 = seg1.P1.Y - seg1.P2.Y  'y1-y2
                dx3 = seg2.P1.X - seg2.P2.X  'x3-x4
                dy3 = seg2.P1.Y - seg2.P2.Y  'y3-y4

                den = dx2 * dy3 - dy2 * dx3

                If System.Math.Abs(den) < 0.000000001 Then
                    'Die Linien sind parallel (Bzw. zumindest nahezu (abstand kleiner 1 Nanometer))
                    Return New PointF(Single.NaN, Single.NaN)
                End If
                'Linienschnittpunkt berechnen
                t1 = (dx1 * dx3 - dx2 * dy1) / den
                ' t1 and t2 are the X and Y of the crossing, computed in Single. For (0,0)-(2,2)
                ' and (0,2)-(2,0): den = -8, giving (1,1).
                t2 = (dx1 * dy3 - dy2 * dy1) / den

                Return New PointF(CType(t1, Single), CType(t2, Single))
            Else
                Return New PointF(Single.NaN, Single.NaN)
            End If

        End Function

        Public Function Contains(ByVal point As System.Drawing.PointF) As Boolean
            ' A zero-length segment contains only its own point, compared exactly.
            If Not iRing.Utilities.Extensions.SystemGraphics.PointFExtensions.IsColinear(point, P1, P2, 0.0001) Then : Return False
            ElseIf P1 = P2 Then : Return point = P1
            End If

            ' A vertical segment has no X range, so its Y range is checked instead.
            If P1.X = P2.X Then
                Return iRing.Utilities.Extensions.DoubleExtensions.InsideRange(Convert.ToDouble(point.Y), _
                                                    CDbl(P1.Y), _
                                                    CDbl(P2.Y), _
                                                    0.000001)
            Else
                Return iRing.Utilities.Extensions.DoubleExtensions.InsideRange(Convert.ToDouble(point.X), _
                                                    CDbl(P1.X), _
                                                    CDbl(P2.X), _
                                                    0.000001)
            End If
        End Function

        ''' <summary>
        ''' Calculates the part that two colinear segments have in common.
        ''' </summary>
        ''' <param name="segment1">First segment.</param>
        ''' <param name="segment2">Second segment.</param>
        ''' <returns>Overlapping segment or <see cref="NullSegment">NullSegment</see>.</returns>
        Public Shared Function GetOverlappingSegment(ByVal segment1 As LineSegmentF, ByVal segment2 As LineSegmentF) As LineSegmentF
            Dim NoIntersection As Boolean
            If Not Intersection(segment1, segment2) Then
                NoIntersection = True
            Else
                NoIntersection = False
            End If

            If NoIntersection Then
                Return NullSegment
            End If

            ' Both segments have to lie on one line
            If Not iRing.Utilities.Extensions.SystemGraphics.PointFExtensions.IsColinear(segment1.P1, segment2.P1, segment2.P2, 0.0001) Then
                Return NullSegment
            End If
            ' Both endpoints of segment1 must be collinear with segment2, so crossing non-parallel
            ' segments yield NullSegment.
            If Not iRing.Utilities.Extensions.SystemGraphics.PointFExtensions.IsColinear(segment1.P2, segment2.P1, segment2.P2, 0.0001) Then
                Return NullSegment
            End If

            ' One segment lies inside the other one
            If segment1.Contains(segment2.P1) AndAlso segment1.Contains(segment2.P2) Then
                Return segment2
            ElseIf segment2.Contains(segment1.P1) AndAlso segment2.Contains(segment1.P2) Then
                Return segment1
            End If

            ' Partial overlaps: the result runs between the endpoints found inside the other
            ' segment. Segments touching at one point, e.g. (0,0)-(1,0) and (1,0)-(2,0), give the
            ' zero-length segment (1,0)-(1,0).
            If segment1.Contains(segment2.P1) AndAlso segment2.Contains(segment1.P2) Then
                Return New LineSegmentF(segment2.P1, segment1.P2)
            ElseIf segment1.Contains(segment2.P2) AndAlso segment2.Contains(segment1.P1) Then
                Return New LineSegmentF(segment1.P1, segment2.P2)
            End If

            If segment1.Contains(segment2.P2) AndAlso segment2.Contains(segment1.P2) Then
                Return New LineSegmentF(segment2.P2, segment1.P2)
            ElseIf segment1.Contains(segment2.P1) AndAlso segment2.Contains(segment1.P1) Then
                Return New LineSegmentF(segment1.P1, segment2.P1)
            End If

            Return NullSegment
        End Function
       
#End Region

        ''' <summary>
        ''' Order-independent comparison with the given precision. Except yields distinct items, so
        ''' duplicate counts are ignored, and two empty lists compare equal.
        ''' </summary>
        Public Shared Function ScrambledEquals(ByVal list1 As IEnumerable(Of LineSegmentF), ByVal list2 As IEnumerable(Of LineSegmentF), ByVal precision As Double) As Boolean
            Dim comparer As New LineSegmentFPrecisionComparer(precision)
            Dim cnt1 = list1.Except(list2, comparer).Any() ' Viel schneller als Count
            Dim cnt2 = list2.Except(list1, comparer).Any() ' Viel schneller als Count
            Return Not cnt2 AndAlso Not cnt1
        End Function


    End Structure
End Namespace
