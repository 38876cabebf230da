' Represents a three-dimensional axis-aligned box by six bounds and lets it grow to enclose points
' or other boxes. After construction the bounds change only through the Update overloads, which
' widen each min and max via private setters. Each setter ignores changes smaller than 0.00001 and
' otherwise raises PropertyChanged with the matching PI_ name. Update snapshots the box with
' Clone, widens it, then compares against the snapshot with the Equals override, so BoundsChanged
' fires once, after the per-field notices, and only if some bound moved. Update, isInfinity, isNaN
' and Equals first compare Env.[GetType] with Env.OFEM and otherwise do nothing or return False.
Imports System.ComponentModel
Imports iRing.Utilities
Imports iRing.Utilities.Extensions

Namespace Common.Math.Geometry
    ''' <summary>
    ''' 三维轴对齐包围盒
    ''' </summary>
    Partial Public Class AxisAlignedBoundingBox3
        Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged接口实现"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Sub OnPropertyChanged(prop As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
        End Sub
#End Region

#Region "属性"

        Public Event BoundsChanged(sender As AxisAlignedBoundingBox3)

        ''' <summary>
        ''' Each PI_ constant is the exact name of its property and is the string passed to
        ''' OnPropertyChanged, so listeners that match by property name see XMin through ZMax.
        ''' </summary>
        Public Const PI_XMIN As String = "XMin"
        Private _xmin As Double
        Public Const PI_XMAX As String = "XMax"
        Private _xmax As Double
        Public Const PI_YMIN As String = "YMin"
        Private _ymin As Double
        Public Const PI_YMAX As String = "YMax"
        Private _ymax As Double
        Public Const PI_ZMIN As String = "ZMin"
        Private _zmin As Double
        Public Const PI_ZMAX As String = "ZMax"
        Private _zmax As Double

        ''' <summary>
        ''' Stores the values as given, without ordering them or raising any event; a box built with
        ''' a min above its max keeps a negative Width, Height or Length.
        ''' </summary>
        Public Sub New(xMin As Double, xMax As Double, yMin As Double, yMax As Double, zMin As Double, zMax As Double)
            _xmin = xMin
            _xmax = xMax
            _ymin = yMin
            _ymax = yMax
            _zmin = zMin
            _zmax = zMax
        End Sub

        ''' <summary>
        ''' The box with corners p1 and p2.
        ''' </summary>
        Public Sub New(p1 As Point3, p2 As Point3)
            ' Sorts each axis so the result is valid whatever the corner order; for p1=(3,0,5) and
            ' p2=(1,2,4) the box spans x 1..3, y 0..2, z 4..5.
            Me.New(System.Math.Min(p1.x, p2.x), System.Math.Max(p1.x, p2.x), System.Math.Min(p1.y, p2.y), System.Math.Max(p1.y, p2.y), System.Math.Min(p1.z, p2.z), System.Math.Max(p1.z, p2.z))
        End Sub

        Public Property XMin As Double
            Get
                Return Me._xmin
            End Get
            Private Set(value As Double)
                ' Absolute tolerance: moving XMin from 2.0 to 2.000004 is dropped, so no field
                ' change and no notice; a NaN value makes the comparison False, so NaN is always
                ' stored and reported.
                Dim pi_unchanged = (System.Math.Abs(value - _xmin) < 0.00001)
                If pi_unchanged Then Exit Property
                Me._xmin = value
                Me.OnPropertyChanged(PI_XMIN)
            End Set
        End Property
        Public Property XMax As Double
            Get
                Return Me._xmax
            End Get
            Private Set(value As Double)
                Dim pi_unchanged = (System.Math.Abs(value - _xmax) < 0.00001)
                If pi_unchanged Then Exit Property
                Me._xmax = value
                Me.OnPropertyChanged(PI_XMAX)
            End Set
        End Property
        Public Property YMin As Double
            Get
                Return Me._ymin
            End Get
            Private Set(value As Double)
                Dim pi_unchanged = (System.Math.Abs(value - _ymin) < 0.00001)
                If pi_unchanged Then Exit Property
                Me._ymin = value
                Me.OnPropertyChanged(PI_YMIN)
            End Set
        End Property
        Public Property YMax As Double
            Get
                Return Me._ymax
            End Get
            Private Set(value As Double)
                Dim pi_unchanged = (System.Math.Abs(value - _ymax) < 0.00001)
                If pi_unchanged Then Exit Property
                Me._ymax = value
                Me.OnPropertyChanged(PI_YMAX)
            End Set
        End Property
        Public Property ZMin As Double
            Get
                Return Me._zmin
            End Get
            Private Set(value As Double)
                Dim pi_unchanged = (System.Math.Abs(value - _zmin) < 0.00001)
                If pi_unchanged Then Exit Property
                Me._zmin = value
                Me.OnPropertyChanged(PI_ZMIN)
            End Set
        End Property
        Public Property ZMax As Double
            Get
                Return Me._zmax
            End Get
            Private Set(value As Double)
                Dim pi_unchanged = (System.Math.Abs(value - _zmax) < 0.00001)
                If pi_unchanged Then Exit Property
                Me._zmax = value
                Me.OnPropertyChanged(PI_ZMAX)
            End Set
        End Property
        ''' <summary>
        ''' Width, Height and Length are the X, Y and Z extents, read through the getters, so a box
        ''' from 0..4 on X has Width 4.
        ''' </summary>
        Public ReadOnly Property Width As Double
            Get
                Return XMax - XMin
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return YMax - YMin
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return ZMax - ZMin
            End Get
        End Property
        Public ReadOnly Property Center As Point3
            Get
                ' Midpoint on each axis; X 0..4, Y 2..6, Z -1..1 gives (2, 4, 0).
                Return New Point3((XMin + XMax) / 2, (YMin + YMax) / 2, (ZMin + ZMax) / 2)
            End Get
        End Property
        Public ReadOnly Property Points() As List(Of Point3)
            Get
                ' The first four corners lie on the ZMin face, walking (min,min), (max,min),
                ' (max,max), (min,max) in X and Y, and the last four repeat that walk on the ZMax
                ' face, so corners i and i+4 share X and Y.
                Return New List(Of Point3)({New Point3(XMin, YMin, ZMin),
                    New Point3(XMax, YMin, ZMin),
                    New Point3(XMax, YMax, ZMin),
                    New Point3(XMin, YMax, ZMin),
                    New Point3(XMin, YMin, ZMax),
                    New Point3(XMax, YMin, ZMax),
                    New Point3(XMax, YMax, ZMax),
                    New Point3(XMin, YMax, ZMax)})
            End Get

        End Property

#End Region

#Region "公共函数"

        Public Function Contains(ByVal pt As Point3, Optional precision As Double = 0.000001) As Boolean
            ' Each axis is tested with the InsideRange extension using the same precision, and all
            ' three tests must pass; And evaluates every axis even after one fails.
            Return pt.x.InsideRange(XMin, XMax, precision) And pt.y.InsideRange(YMin, YMax, precision) And pt.z.InsideRange(ZMin, ZMax, precision)
        End Function

        ''' <summary>
        ''' 根据pt更新包围盒,如果pt已在包围盒内,则不更新
        ''' </summary>
        ''' <param name="pt"></param>
        Public Sub Update(ByVal pt As Point3)
            ' Outside the OFEM environment the box is left untouched and no event fires.
            If Env.[GetType] <> Env.OFEM Then Exit Sub
            Dim oldbox = Me.Clone
            ' Each bound only widens: with XMin=1 and XMax=5, pt.x=7 keeps XMin 1 and sets XMax 7,
            ' while pt.x=3 changes neither.
            XMin = System.Math.Min(pt.x, XMin)
            YMin = System.Math.Min(pt.y, YMin)
            ZMin = System.Math.Min(pt.z, ZMin)
            XMax = System.Math.Max(pt.x, XMax)
            YMax = System.Math.Max(pt.y, YMax)
            ZMax = System.Math.Max(pt.z, ZMax)
            '只有包围盒发生变化时,才触发BoundsChanged
            If Object.Equals(Me, oldbox) Then Exit Sub
            ' Reached only when some bound differs exactly from the snapshot; since the setters
            ' skip moves under 0.00001, a point 0.000005 below XMin=0 leaves the box as it was and
            ' raises nothing.
            RaiseEvent BoundsChanged(Me)
        End Sub
        ''' <summary>
        ''' Same widening and event rules as the Point3 overload, taking the coordinates separately.
        ''' </summary>
        Public Sub Update(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            If Env.[GetType] <> Env.OFEM Then Exit Sub
            Dim oldbox = Me.Clone
            XMin = System.Math.Min(x, XMin)
            YMin = System.Math.Min(y, YMin)
            ZMin = System.Math.Min(z, ZMin)
            XMax = System.Math.Max(x, XMax)
            YMax = System.Math.Max(y, YMax)
            ZMax = System.Math.Max(z, ZMax)
            '只有包围盒发生变化时,才触发BoundsChanged
            If Object.Equals(Me, oldbox) Then Exit Sub
            RaiseEvent BoundsChanged(Me)
        End Sub
        ''' <summary>
        ''' 更新包围盒,如果bounding_box已在包围盒内,则不更新
        ''' </summary>
        ''' <param name="bounding_box"></param>
        Public Sub Update(ByVal bounding_box As AxisAlignedBoundingBox3)
            ' Widens this box to the union of both extents; a box already inside leaves every
            ' bound unchanged, so no event fires.
            If Env.[GetType] <> Env.OFEM Then Exit Sub
            Dim oldbox = Me.Clone
            XMin = System.Math.Min(bounding_box.XMin, XMin)
            YMin = System.Math.Min(bounding_box.YMin, YMin)
            ZMin = System.Math.Min(bounding_box.ZMin, ZMin)
            XMax = System.Math.Max(bounding_box.XMax, XMax)
            YMax = System.Math.Max(bounding_box.YMax, YMax)
            ZMax = System.Math.Max(bounding_box.ZMax, ZMax)
            '只有包围盒发生变化时,才触发BoundsChanged
            If Object.Equals(Me, oldbox) Then Exit Sub
            RaiseEvent BoundsChanged(Me)
        End Sub
        Public Shared Function isInfinity(ByVal aabb As AxisAlignedBoundingBox3) As Boolean
            ' Return 0 converts to False, so outside the OFEM environment no box reports an
            ' infinite bound.
            If Env.[GetType] <> Env.OFEM Then Return 0
            ' A null box is rejected with ArgumentException instead of being treated as finite.
            If aabb Is Nothing Then Throw New ArgumentException("null is not a valid bounding box")
            ' True as soon as any one of the six bounds is positive or negative infinity.
            If Double.IsInfinity(aabb.XMin) Then Return True
            If Double.IsInfinity(aabb.XMax) Then Return True
            If Double.IsInfinity(aabb.YMin) Then Return True
            If Double.IsInfinity(aabb.YMax) Then Return True
            If Double.IsInfinity(aabb.ZMin) Then Return True
            If Double.IsInfinity(aabb.ZMax) Then Return True
            Return False
        End Function
        Public Shared Function isNaN(ByVal aabb As AxisAlignedBoundingBox3) As Boolean
            ' As in isInfinity, 0 converts to False outside the OFEM environment, and a null box
            ' throws.
            If Env.[GetType] <> Env.OFEM Then Return 0
            If aabb Is Nothing Then Throw New ArgumentException("null is not a valid bounding box")
            If Double.IsNaN(aabb.XMin) Then Return True
            If Double.IsNaN(aabb.XMax) Then Return True
            If Double.IsNaN(aabb.YMin) Then Return True
            If Double.IsNaN(aabb.YMax) Then Return True
            If Double.IsNaN(aabb.ZMax) Then
                Return True
            End If
            If Double.IsNaN(aabb.ZMin) Then
                Return True
            End If
            Return False
        End Function

        Public Function Clone() As AxisAlignedBoundingBox3
            ' Goes through the six-value constructor, so copying raises no event and the copy
            ' starts with no handlers attached; Update relies on it as an independent snapshot.
            Return New AxisAlignedBoundingBox3(XMin, XMax, YMin, YMax, ZMin, ZMax)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Env.[GetType] <> Env.OFEM Then Return 0
            ' Requires the exact same runtime type, so an instance of any other type, including a
            ' derived one, never compares equal.
            If obj Is Nothing OrElse Not obj.[GetType]() Is Me.[GetType]() Then Return False
            If Me Is obj Then Return True
            Dim other As AxisAlignedBoundingBox3 = obj
            ' Compares all six bounds exactly, with no tolerance; Update depends on this exactness
            ' to detect any bound the setters accepted.
            If Not XMin = other.XMin OrElse Not XMax = other.XMax OrElse Not YMin = other.YMin OrElse Not YMax = other.YMax OrElse Not ZMin = other.ZMin OrElse Not ZMax = other.ZMax Then
                Return False
            Else
                Return True
            End If
        End Function

#End Region

    End Class
End Namespace
