Imports System.ComponentModel
Imports iRing.Utilities

Namespace Common.Math.Geometry

    ''' <summary>
    ''' Represents an immutable 2D point
    ''' </summary>
    <LicenseProvider(GetType(LicProvider))>
    Partial Public Class Point2

        ''' <summary>
        ''' Maximum precision at which two <see cref="Point2"/>s are considered equal
        ''' </summary>
        Public Const Epsilon As Double = 0.00000000001 ' m

        '''<inheritdoc cref="Point2(double, double)"/>
        Public ReadOnly Property x As Double
            Get
                Return _x
            End Get
        End Property

        '''<inheritdoc cref="Point2(double, double)"/>
        Public ReadOnly Property y As Double
            Get
                Return _y
            End Get
        End Property

        Private ReadOnly _x As Double
        Private ReadOnly _y As Double

        Public Sub New(x As Double, y As Double)
            _x = x
            _y = y
        End Sub

        ''' <summary>
        ''' Runs once before the first use of Point2. If the licence check throws, the type stays
        ''' unusable and later accesses fail with TypeInitializationException.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(Point2))
        End Sub

        ''' <summary>
        ''' Tests two points' equality
        ''' </summary>
        ''' <param name="p1">1st</param>
        ''' <param name="p2">2nd</param>
        ''' <returns>true if the X and Y coordinates of p1 and p2 do not differ by at least <see cref="Epsilon"/></returns>
        Public Shared Operator =(p1 As Point2, p2 As Point2) As Boolean
            ' This check comes first so that two Nothing operands count as equal. After it, the
            ' Xor test only sees the case where exactly one side is Nothing.
            If ReferenceEquals(p1, p2) Then
                Return True
            ElseIf (p1 Is Nothing) Xor (p2 Is Nothing) Then
                Return False '1 Nothing, 1 not
            Else
                ' A difference of exactly Epsilon still counts as equal. Tolerance equality is not
                ' transitive: (0,0) = (0,1e-11) and (0,1e-11) = (0,2e-11), but (0,0) <> (0,2e-11).
                If System.Math.Abs(p1.x - p2.x) > Epsilon Then Return False 'x not equal
                If System.Math.Abs(p1.y - p2.y) > Epsilon Then Return False 'y not equal
                Return True 'both equal
            End If
        End Operator

        ''' <summary>
        ''' Tests two points' inequality
        ''' </summary>
        ''' <param name="p1">1st</param>
        ''' <param name="p2">2nd</param>
        ''' <returns>true if the X or Y coordinates of p1 and p2 differ by at least <see cref="Epsilon"/></returns>
        Public Shared Operator <>(p1 As Point2, p2 As Point2) As Boolean
            'equal?
            If ReferenceEquals(p1, p2) Then Return False

            '1 Nothing, 1 not
            If (p1 Is Nothing) Xor (p2 Is Nothing) Then Return True

            'ok x differ by a lot?
            If System.Math.Abs(p1.x - p2.x) > Epsilon Then Return True

            'y differ?
            Dim differ As Boolean = (System.Math.Abs(p1.y - p2.y) > Epsilon)
            If differ Then Return True

            'nah, equal
            Return False
        End Operator

        ''' <summary>
        ''' Calculates the vector from a point to another
        ''' </summary>
        ''' <param name="p1">Point from which the vector starts</param>
        ''' <param name="p2">Point from which the vector ends</param>
        ''' <exception cref="ArgumentNullException">p1 and p2 are null</exception>
        ''' <remarks>This equates to the mathematical p1-p2</remarks>
        Public Shared Operator -(p1 As Point2, p2 As Point2) As Vector2
            If p1 Is Nothing AndAlso p2 Is Nothing Then
                Throw New ArgumentNullException
            End If
            If p1 Is Nothing Then Return New Vector2(-p2.x, -p2.y)
            If p2 Is Nothing Then Return New Vector2(p1.x, p1.y)
            ' For example, (5,3) - (2,1) gives the vector (3,2).
            Return New Vector2(p1._x - p2._x, p1._y - p2._y)
        End Operator

        ''' <summary>
        ''' Translates a point by a vector
        ''' </summary>
        ''' <param name="p">Point to translate</param>
        ''' <param name="v">Translation vector</param>
        ''' <returns>Translated point</returns>
        ''' <exception cref="ArgumentNullException">p is nothing</exception>
        Public Shared Operator +(p As Point2, v As Vector2) As Point2
            If p Is Nothing AndAlso v Is Nothing Then
                Throw New ArgumentNullException
            ElseIf p Is Nothing Then
                Throw New ArgumentNullException
            End If
            ' A Nothing vector means no translation. The same immutable instance is returned.
            If v Is Nothing Then Return p
            Return New Point2(p._x + v.x, p._y + v.y)
        End Operator

        ''' <summary>
        ''' Represents the point at World origin
        ''' </summary>
        ''' <returns>point at coordinates 0x,0y</returns>
        Public Shared ReadOnly Property Origin As Point2
            Get
                ' This is only created when needed.
                If _orgin Is Nothing Then _orgin = New Point2(0, 0)

                'return cached origin
                Return _orgin
            End Get
        End Property

        ''' <inheritdoc />
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If Not TypeOf obj Is Point2 Then Return False
            Dim p2 As Point2 = CType(obj, Point2)
            ' This uses exact comparison, unlike the = operator. For example, (0,0) and (0,1e-12)
            ' are = but not Equals.
            If x <> p2.x Then Return False
            If y <> p2.y Then Return False
            Return True
        End Function

        ''' <inheritdoc />
        Public Overrides Function GetHashCode() As Integer
            ' The hash is built from the same exact fields that Equals compares, so it follows
            ' Equals rather than the tolerant = operator.
            Return HashCodes.CreateHashCode(_x, _y)
        End Function

        ''' <summary>
        ''' Computes the distance between two 2D points
        ''' </summary>
        Public Shared Function DistanceBetween(p1 As Point2, p2 As Point2) As Double
            ' Both arguments must be non-Nothing. For example, (0,0) and (3,4) give 5.
            Return ((p1._x - p2._x) ^ 2 + (p1._y - p2._y) ^ 2) ^ 0.5
        End Function

        ''' <summary>
        ''' Computes an axis-oriented box containing all input points
        ''' </summary>
        ''' <param name="points">point set</param>
        ''' <returns>The two extremities of the containing box (left-bottom, top-right)</returns>
        Public Shared Function BoundingBox(points As IEnumerable(Of Point2)) As Tuple(Of Point2, Point2)
            Dim r As Double = Double.NegativeInfinity
            Dim l As Double = Double.PositiveInfinity
            Dim b As Double = Double.NegativeInfinity
            Dim t As Double = Double.PositiveInfinity

            For Each p In points
                ' r and b hold the maximum x and y, and l and t hold the minimum x and y. For
                ' (1,5) and (3,2) the result is (1,2),(3,5).
                r = System.Math.Max(r, p._x)
                b = System.Math.Max(b, p._y)
                l = System.Math.Min(l, p._x)
                t = System.Math.Min(t, p._y)
            Next

            ' With no points, the result is (+Infinity,+Infinity),(-Infinity,-Infinity).
            Return New Tuple(Of Point2, Point2)(New Point2(l, t), New Point2(r, b))
        End Function

        ''' <summary>
        ''' Computes the centroid (barycenter) of a set of points
        ''' </summary>
        Public Shared Function Centroid(points As IEnumerable(Of Point2)) As Point2
            Dim x As Double = 0
            Dim y As Double = 0

            For Each p In points
                x += p._x
                y += p._y
            Next

            ' Count() enumerates the points again, so the sequence must give the same items on a
            ' second pass. With no points, this computes 0/0, which gives NaN. For example, (0,0)
            ' and (2,4) give (1,2).
            Return New Point2(x / points.Count(), y / points.Count())
        End Function

        ''' <summary>
        ''' Tests which side of a line a point lies
        ''' </summary>
        ''' <param name="a">One point on the line</param>
        ''' <param name="b">One other point on the line</param>
        ''' <param name="m">The point to test</param>
        ''' <returns>1: <paramref name="m"/> is to the right of the line going from <paramref name="a"/> to <paramref name="b"/>; 0: on the line; -1: to the left</returns>
        Public Shared Function WhichSide(a As Point2, b As Point2, m As Point2) As Integer
            ' This is the sign of the cross product of a->b and a->m, with no Epsilon applied.
            ' Only exactly collinear points give 0. For example, a=(0,0), b=(1,0), m=(0,1) gives
            ' 1.
            Return System.Math.Sign((b._x - a._x) * (m._y - a._y) - (b._y - a._y) * (m._x - a._x))
        End Function

        ''' <summary>
        ''' Returns the shortest distance between a point and a line
        ''' </summary>
        ''' <param name="x">Point from which to measure the distance</param>
        ''' <param name="p1">One point on the line</param>
        ''' <param name="p2">One other point on the line</param>
        ''' <returns>2D distance, or NaN if <paramref name="p1"/> and <paramref name="p2"/> are the same point</returns>
        Public Shared Function DistancePointToLine2D(x As Point2, p1 As Point2, p2 As Point2) As Double
            'https://stackoverflow.com/a/6853926

            Dim x0 As Double = x.x
            Dim y0 As Double = x.y

            Dim x1 As Double = p1.x
            Dim y1 As Double = p1.y

            Dim x2 As Double = p2.x
            Dim y2 As Double = p2.y

            ' num is twice the area of the triangle, and den is the length from p1 to p2. For
            ' example, x=(0,1), p1=(0,0), p2=(2,0) gives 2/2 = 1.
            Dim num As Double = System.Math.Abs((y2 - y1) * x0 - (x2 - x1) * y0 + x2 * y1 - y2 * x1)
            Dim den As Double = System.Math.Sqrt((y2 - y1) ^ 2 + (x2 - x1) ^ 2)
            ' Only exactly identical points give NaN. Points closer than Epsilon still divide by a
            ' tiny den.
            Dim undefined As Boolean = den = 0

            If undefined Then Return Double.NaN Else Return num / den
        End Function

        ''' <summary>
        ''' Represents this point in the form X:100.00, Y: -200.00
        ''' </summary>
        ''' <returns>In the form X:100.00, Y: -200.00</returns>
        Public Overrides Function ToString() As String
            ' The numbers are formatted with the current culture and all significant digits, not
            ' fixed to two decimals.
            Return String.Format("X: {0}, Y: {1}", x, y)
        End Function

        ''' <summary>
        ''' Narrowing, because Single keeps only about 7 significant digits.
        ''' </summary>
        Public Shared Narrowing Operator CType(p As Point2) As PointF
            Return New PointF(CSng(p.x), CSng(p.y))
        End Operator

        ''' <summary>
        ''' Widening, because every Single value is exactly representable as a Double.
        ''' </summary>
        Public Shared Widening Operator CType(p As PointF) As Point2
            Return New Point2(p.X, p.Y)
        End Operator

        Private Shared _orgin As Point2

        Public Function GetDataSaveObject() As DataSaveClass
            Return New DataSaveClass(Me)
        End Function

        Public Shared Function LoadFromSaveObject(data As DataSaveClass) As Point2
            Return DataSaveClass.LoadToPoint2(data)
        End Function

        <LicenseProvider(GetType(LicProvider))>
        Partial Public Class DataSaveClass
            Public Property x As Double
            Public Property y As Double

            ''' <summary>
            ''' Each save type validates its own licence, independently of Point2.
            ''' </summary>
            Shared Sub New()
                LicenseManager.Validate(GetType(DataSaveClass))
            End Sub

            ''' <summary>
            ''' Lets the object be created empty and then filled through x and y.
            ''' </summary>
            Public Sub New()
            End Sub

            Public Sub New(p As Point2)
                x = p.x
                y = p.y
            End Sub

            ''' <summary>
            ''' data must not be Nothing.
            ''' </summary>
            Public Shared Function LoadToPoint2(data As DataSaveClass) As Point2
                Return New Point2(data.x, data.y)
            End Function
        End Class
    End Class

    <LicenseProvider(GetType(LicProvider))>
    Public Class Point2SaveClass

        Public Property x As Double
        Public Property y As Double

        Shared Sub New()
            LicenseManager.Validate(GetType(Point2SaveClass))
        End Sub

    End Class

End Namespace
