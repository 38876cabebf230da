Imports System.Drawing
Imports System.IO
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Absolute_System.Math
Namespace Common
Public Class PathF

    ''' <summary>
    ''' Flag determining whether to treat as closed polyline.
    ''' </summary>
    Private mClosed As Boolean

    ''' <summary>
    ''' Backing field for <see cref="Points"/> property.
    ''' </summary>
    ''' <remarks>
    ''' The values assigned to this field are copied during construction to prevent
    ''' users from passing in and then changing the values after the fact or retrieving
    ''' this array and modifying it.
    ''' </remarks>
    Private mPoints() As PointF

    Private mLength As Double = Double.NaN
    Private mArea As Double = Double.NaN

    Private _Version As Integer = 1

    ''' <summary>
    ''' Constructs a polygon with the given point sequence
    ''' </summary>
    ''' <param name="points"></param>
    ''' <remarks>
    ''' The points in the sequence are copied and stored in this <see cref="PathF"/> object
    ''' to guarantee the returned coordinates do not get changed by the caller afterwards or
    ''' returning values that could be changed by the caller.
    ''' </remarks>
    Public Sub New(ByVal points As IEnumerable(Of PointF))
        ' The constructor copies the points, so later changes to the caller's sequence do not
        ' affect this path. At least one point is required, because the first point is read right
        ' away.
        mPoints = points.ToArray

        ' 첫번째와 마지막 점 ==> 같으면  PathF 닫혀있음
        If mPoints(0).Equals(mPoints(points.Count - 1)) Then
            mClosed = True
        End If
    End Sub

    Public Function ContainsPoint(ByVal point As PointF) As Boolean

        ' This starts at 0, so the ray always reaches at least Y = 10 even when every point lies
        ' below zero.
        Dim extent As Double

        For Each pt In mPoints
            extent = System.Math.Max(extent, pt.Y)
        Next

        ' The ray runs from the point to 10 above the highest Y, tilted slightly in X, so it can
        ' cross edges above the point.
        Dim LS As New LineSegmentF(point, New PointF(point.X + 0.001, extent + 10))

        Dim intersectCount As Integer = 0
        Dim f As Integer = 1

        ' Only consecutive point pairs are tested, so the closing edge counts only when the last
        ' point repeats the first.
        While f <= mPoints.Count - 1
            If LineSegmentF.Intersection(LS, New LineSegmentF(mPoints(f - 1), mPoints(f))) = True Then
                intersectCount += 1
            End If
            f += 1
        End While

        ' Even-odd rule: an odd number of crossings means the point is inside.
        Return intersectCount Mod 2 <> 0
    End Function

    ''' <summary>
    ''' Returns copy the points in this polygon.
    ''' </summary>
    ''' <value>A copy of the points that make up this polygon.</value>
    ''' <remarks>
    ''' Returns a copy of the points that make up this polygon because the following properties:
    '''     1. Each time the results are used the same sequence and values are always returned.
    '''     2. Users cannot casually modify the values returned by this property.
    ''' The implementation is such that this the quickest solution for the properties above.
    ''' As this function is called many times, we do not consider the possible inefficiencies
    ''' from the copy operation.  One way to bypass this penalty is to add the
    ''' number of points and an <c>Item(Integer)</c> function to this class to allow this class
    ''' to be enumerated by users, but only readable accesses would be allowed.  This however
    ''' does not prevent users from modifying the points value once they have done something similar
    ''' to obtain a local copy.
    ''' </remarks>
    Public ReadOnly Property Points() As PointF()
        Get
            ' PointF is a value type, so cloning the array is enough to keep callers from changing
            ' the stored points.
            Return CType(mPoints.Clone(), PointF())
        End Get
    End Property

    ''' <summary>
    ''' Flag indicating whether to treat as a closed polygon.
    ''' </summary>
    ''' <value><c>True</c> if considered closed.</value>
    ''' <remarks>
    ''' A polygon is considered closed when the first and last points in
    ''' <see cref="Points"/> are equal.
    ''' </remarks>
    Public ReadOnly Property Closed() As Boolean
        Get
            Return mClosed
        End Get
    End Property

    ''' <summary>
    ''' Returns the length of the polyline. 
    ''' </summary>
    ''' <value>The length of the polyline.</value>
    ''' <remarks>
    ''' For empty polgons a 0.0 is returned. The returned value is the same regardless of the
    ''' setting for <see cref="Closed"/> (i.e., a <b>PathF</b> is not explicitly closed).
    ''' </remarks>
    Public ReadOnly Property Length() As Double
        Get
            ' NaN marks that the length has not been computed yet.
            If Double.IsNaN(mLength) Then
                CalcLength()
            End If

            Return mLength
        End Get
    End Property

    ''' <summary>
    ''' Calculates the length of the polyline and sets <see cref="mLength"/>.
    ''' </summary>
    Private Sub CalcLength()
        mLength = 0.0

        ' The closing edge is never added. For example, (0,0),(3,4),(3,0) gives 5 + 4 = 9. An
        ' empty or single-point path gives 0.
        For i = 1 To mPoints.Length - 1
            mLength += System.Math.Sqrt((mPoints(i - 1).X - mPoints(i).X) ^ 2 + (mPoints(i - 1).Y - mPoints(i).Y) ^ 2)
        Next
    End Sub

    ''' <summary>
    ''' Determines whether or not this lines self-intersects.
    ''' </summary>
    ''' <returns><c>True</c> if self-intersects, <c>False</c> otherwise.</returns>
    Public Function SelfIntersects() As Boolean
        Dim L(mPoints.Count - 2) As LineSegmentF

        For i = 1 To mPoints.Count - 1
            L(i - 1) = New LineSegmentF(mPoints(i - 1), mPoints(i))

            ' closed shape 일 때 마지막과 첫번째 point 값은 같기 때문
            For j As Integer = 0 To i - 3
                ' The first and last segments touch when the path is closed. This pair is skipped
                ' whether or not the path is closed.
                If ((j = 0) And (i = mPoints.Count - 1)) Then
                    Continue For
                End If
                If (LineSegmentF.Intersection(L(i - 1), L(j))) Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the area of the polyline. 
    ''' </summary>
    ''' <value>The area of the polyline.</value>
    ''' <remarks>
    ''' For polygons with fewer than three points, 0.0 is returned. 
    ''' </remarks>
    Public ReadOnly Property Area() As Double
        Get
            If Double.IsNaN(mArea) Then
                ' http://www.mathwords.com/a/area_polygon.htm, 
                ' Translated the algorithm described there.  However, as there the numbering 
                ' starts at 1, we adjust for a starting index of 0.
                Dim areaSum As Double = 0.0
                Dim numPoints As Integer = mPoints.Count
                Dim bUseSegment As Boolean = (numPoints < 3)

                If bUseSegment Then
                    ' This value is returned without being stored in mArea.
                    Return 0.0
                Else
                    areaSum = 0.0
                    ' Each point's X is multiplied by the Y difference of its neighbours, wrapping
                    ' around at both ends. For the square (0,0),(2,0),(2,2),(0,2) the sum is 0 + 4
                    ' + 4 + 0 = 8, which gives an area of 4. A repeated closing point adds an edge
                    ' of zero length and does not change the result.
                    areaSum += mPoints(0).X * (mPoints(1).Y - mPoints(numPoints - 1).Y)
                    For i = 1 To numPoints - 2
                        areaSum += mPoints(i).X * (mPoints(i + 1).Y - mPoints(i - 1).Y)
                    Next
                    areaSum += mPoints(numPoints - 1).X * (mPoints(0).Y - mPoints(numPoints - 2).Y)
                    ' Taking the absolute value makes the area the same for either winding
                    ' direction.
                    mArea = System.Math.Abs(areaSum / 2.0)
                End If
            End If

            Return mArea
        End Get
    End Property

    Private Sub read(ByVal stream As Stream)
        Dim reader As New BinaryReader(stream)
        ' The layout matches writeToStream: an Int32 version, an Int32 count, then a Single X and
        ' a Single Y for each point.
        VersionHelpers.CheckVersion(_Version, reader.ReadInt32(), Me.GetType.Name)

        Dim count As Integer = reader.ReadInt32()
        ReDim mPoints(count - 1)
        For i As Integer = 0 To count - 1
            mPoints(i) = New PointF(reader.ReadSingle(), reader.ReadSingle())
        Next
    End Sub

    Public Sub writeToStream(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
        Dim writer As BinaryWriter
        ' The writer is not disposed, so outputStream stays open. The Flush below pushes out
        ' anything still buffered.
        writer = New BinaryWriter(outputStream)
        writer.Write(_Version)

        If mPoints Is Nothing Then
            ' Allow a null point array to indicate an empty collection.
            writer.Write(CInt(0))
        Else
            writer.Write(mPoints.Count)
            For Each pt In mPoints
                writer.Write(pt.X)
                writer.Write(pt.Y)
            Next
        End If

        writer.Flush()
    End Sub

    Public Overloads Function Equals(other As PathF) As Boolean
        ' source : http://msdn.microsoft.com/en-us/library/336aedhh.aspx
        ' If the person wants to see if an object is equal to null. Obviously, if it is null then it isn't equal to this object.
        If other Is Nothing Then
            Return False
        End If

        ' If both variables point to the same object then they must be equal.
        If Object.ReferenceEquals(Me, other) Then
            Return True
        End If
        ' The comparison depends on order. Closed is not compared, because it follows from the
        ' points.
        Return Points.SequenceEqual(other.Points)
    End Function

    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        If Object.ReferenceEquals(Me, obj) Then
            Return True
        End If
        ' Only an exact type match can be equal, so a subclass instance never equals a PathF.
        If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then
            Return False
        End If
        Return Equals(CType(obj, PathF))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return iRing.Utilities.HashCodes.CreateHashCode(mPoints)
    End Function

End Class
End Namespace
