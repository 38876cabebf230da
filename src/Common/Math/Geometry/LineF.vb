Imports System.ComponentModel
Imports System.Drawing

Namespace Common.Math.Geometry
''' <summary>
''' A 2D Line
''' represented by one point and a direction
''' </summary>
<LicenseProvider(GetType(myLicenseProvider))>
Public Class LineF

    Private m_point As PointF
    Private m_dir As VectorF

    ''' <summary>
    ''' The line through p1 and p2; Direction runs from p1 to p2 with their distance as length.
    ''' </summary>
    Public Sub New(ByVal p1 As PointF, ByVal p2 As PointF)
        m_point = p1
        m_dir = New VectorF(p2.X - p1.X, p2.Y - p1.Y)
    End Sub
    ''' <summary>
    ''' Direction
    ''' </summary>
    Public ReadOnly Property Direction() As VectorF
        Get
            Return m_dir
        End Get

    End Property
    ''' <summary>
    ''' Point of line
    ''' </summary>
    Public ReadOnly Property Point() As PointF
        Get
            Return m_point
        End Get

    End Property
    ''' <summary>
    ''' Get line point given a parameter
    ''' </summary>
    ''' <param name="t">line parameter</param>
    ''' <returns>line point at t</returns>
    Public Function PointAt(ByVal t As Double) As PointF
        ' t counts multiples of Direction: t = 0 gives Point, t = 1 gives Point plus Direction.
        Return CType(m_point + t * m_dir, PointF)

    End Function

    ''' <summary>
    ''' Calculate the perpendicular distance between a given point and the infinite line represented by this object.
    ''' </summary>
    ''' <param name="point">The given point.</param>
    ''' <returns>Perpendicular distance between <paramref name="point" /> and the infinite line represented by this object.</returns>
    Public Function DistanceFrom(point As PointF) As Double
        ' |D|² minus (D·Direction)² is the squared perpendicular distance only when Direction has
        ' unit length. Example: Point (0,0), Direction (1,0), query (3,4) gives 25 − 9 = 16, so
        ' the distance is 4.
        Dim D = New VectorF(point.X - Me.Point.X, point.Y - Me.Point.Y), dotProduct = D.dot(Direction),
     calculatedDistance = D.dot(D) - System.Math.Pow(dotProduct, 2.0)
        Dim distance As Double
        distance = 0.0
        ' Using Math.Sqrt on negative numbers produces NaN. Check for negatives and 
        ' NaN and bail out early if found.
        If Double.IsNaN(calculatedDistance) OrElse calculatedDistance < 0.0 Then
            ' Rounding can make the value slightly negative for points on the line. NaN input also
            ' reads as distance 0.
            Return 0.0
        End If

        distance = System.Math.Sqrt(calculatedDistance)
        Return distance

    End Function

    ''' <summary>
    ''' Calcluates the signed magnitude (in units of the DirectionVector) of a given
    ''' point's projected component on this line.
    ''' </summary>
    Public Function ComponentOfProjected(point As PointF) As Double
        Dim dx = point.X - m_point.X, dy = point.Y - m_point.Y
        Dim Direction = m_dir

        ' This is the signed distance along the line only for a unit Direction. Example: Direction
        ' (2,0) and a point 3 units ahead gives 6.
        Return New VectorF(dx, dy).dot(Direction)

    End Function

    Shared Sub New()
        ' The license is checked once per type before first use.
        LicenseManager.Validate(GetType(LineF))
    End Sub
End Class
End Namespace
