Imports System.ComponentModel
Imports System.Drawing

Namespace Common.Math.Geometry
<LicenseProvider(GetType(myLicenseProvider))>
Partial Public Class AxisAlignedBoundingBoxF
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised once per Update call, only when at least one bound moved beyond the 0.00001
    ''' tolerance; PropertyChanged fires separately for each bound that changed.
    ''' </summary>
    Public Event BoundsChanged(ByVal sender As AxisAlignedBoundingBoxF)

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public, so outside code can raise PropertyChanged with any property name.
    ''' </summary>
    Public Sub OnPropertyChanged(prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

    Public Const PI_XMIN As String = "XMin"
    ' Propery: x_min  the x-axis minimum  
    Private m_xmin As Single
    Public Const PI_XMAX As String = "XMax"
    ' Property: x_max the x-axis maximum
    Private m_xmax As Single
    Public Const PI_YMIN As String = "YMin"
    ' Property: y_min  the y-axis minimum 
    Private m_ymin As Single
    Public Const PI_YMAX As String = "YMax"
    ' Property: y_max  the y-axis maximum
    Private m_ymax As Single

    Public Sub New(xMin As Single, xMax As Single, yMin As Single, yMax As Single)
        m_xmin = xMin
        m_xmax = xMax
        m_ymin = yMin
        m_ymax = yMax
    End Sub

    ''' <summary>
    ''' Property: x-axis minimum
    ''' </summary>
    Public Property XMin As Single
        Get
            Return m_xmin
        End Get
        Private Set(ByVal value As Single)
            Dim bSame As Boolean
            ' Moves smaller than 0.00001 are dropped, so the old value stays and no event fires.
            ' Example: 1.0 to 1.000005 is ignored. A NaN difference compares false, so NaN, or
            ' infinity set again over infinity, is always stored and announced.
            If System.Math.Abs((value - m_xmin)) < 0.00001 Then
                bSame = True
            Else
                bSame = False
            End If
            If bSame = True Then Exit Property
            m_xmin = value
            OnPropertyChanged(PI_XMIN)
        End Set
    End Property

    ''' <summary>
    ''' Property: x-axis maximum
    ''' </summary>
    Public Property XMax As Single
        Get
            Return m_xmax
        End Get
        Private Set(ByVal value As Single)
            Dim bSame As Boolean
            If System.Math.Abs((value - m_xmax)) < 0.00001 Then
                bSame = True
            Else
                bSame = False
            End If
            If bSame = True Then Exit Property
            m_xmax = value
            OnPropertyChanged(PI_XMAX)
        End Set
    End Property
    ''' <summary>
    ''' Property:y-axis minimum
    ''' </summary>
    Public Property YMin As Single
        Get
            Return m_ymin
        End Get
        Private Set(ByVal value As Single)
            Dim bSame As Boolean
            If System.Math.Abs((value - m_ymin)) < 0.00001 Then
                bSame = True
            Else
                bSame = False
            End If
            If bSame = True Then Exit Property
            m_ymin = value
            OnPropertyChanged(PI_YMIN)
        End Set
    End Property
    ''' <summary>
    ''' Property: y-axis maximum
    ''' </summary>
    Public Property YMax As Single
        Get
            Return m_ymax
        End Get
        Private Set(ByVal value As Single)
            Dim bSame As Boolean
            If System.Math.Abs((value - m_ymax)) < 0.00001 Then
                bSame = True
            Else
                bSame = False
            End If
            If bSame = True Then Exit Property
            m_ymax = value
            OnPropertyChanged(PI_YMAX)
        End Set
    End Property
    ''' <summary>
    ''' Get width of the AABB
    ''' </summary>
    Public ReadOnly Property Width As Single
        Get
            ' Negative whenever XMax is below XMin.
            Return m_xmax - m_xmin
        End Get
    End Property
    ''' <summary>
    ''' Get height of AABB
    ''' </summary>
    Public ReadOnly Property Height As Single
        Get
            Return m_ymax - m_ymin
        End Get
    End Property

    Public Function ComputeCenter() As PointF
        ' Any infinite or NaN bound returns the origin instead of a non-finite center.
        If AxisAlignedBoundingBoxF.isInfinity(Me) OrElse AxisAlignedBoundingBoxF.isNaN(Me) Then
            Return New PointF(0, 0)
        Else
            Return New PointF((m_xmin + m_xmax) / 2, (m_ymin + m_ymax) / 2)
        End If

    End Function
    ''' <summary>
    '''  Test whether or not this AABB contains point (xc, yc)
    ''' </summary>
    ''' <param name='pt'>point to test</param>
    ''' <returns>true if AABB contains pt, else false.</returns>
    Public Function Contains(ByVal pt As PointF) As Boolean
        Dim bReturn As Boolean

        ' Edges are inclusive, so a point on the border counts as inside. A NaN coordinate fails
        ' every comparison and is reported as contained.
        If (pt.X < m_xmin) OrElse (pt.X > m_xmax) OrElse (pt.Y < m_ymin) OrElse (pt.Y > m_ymax) Then
            bReturn = False
        Else
            bReturn = True
        End If

        Return bReturn
    End Function
    ''' <summary>
    ''' Compare the bounds of this aabb with the given one, and update the 
    ''' bounds if necessary so I contain both my original bounds and the new one.
    ''' </summary>
    Public Sub Update(ByVal x As Single, ByVal y As Single)
        ' If we update anything, we'll need to fire the BoundsChanged event
        ' so make a copy of our old bounds here
        Dim before As AxisAlignedBoundingBoxF = Me.Clone()

        ' Math.Min and Math.Max return NaN when either argument is NaN, so one NaN coordinate
        ' makes that bound NaN.
        XMin = System.Math.Min(x, XMin)
        YMin = System.Math.Min(y, YMin)
        XMax = System.Math.Max(x, XMax)
        YMax = System.Math.Max(y, YMax)

        ' If our bounds actually changed, fire the event
        If Not (Me.Equals(before)) Then
            ' before was captured prior to the four setters, and Equals uses the same 0.00001
            ' tolerance, so sub-tolerance changes never raise this.
            RaiseEvent BoundsChanged(Me)
        End If
    End Sub

    Public Sub Update(pt As PointF)
        Update(pt.X, pt.Y)
    End Sub

    Public Sub Update(lineSegment As LineSegmentF)
        ' Two separate updates, so one segment can raise BoundsChanged twice.
        Update(lineSegment.P1)
        Update(lineSegment.P2)
    End Sub

    Public Sub Update(point As PointF, size As SizeF)
        ' If we update anything, we'll need to fire the BoundsChanged event
        ' so make a copy of our old bounds here
        Dim before As AxisAlignedBoundingBoxF = Me.Clone()
        Dim pt As PointF

        ' size is the full extent centred on point. Example: point (10,10) with size (4,2) adds
        ' corners (8,9) and (12,11). A negative size swaps the corners, and both are still
        ' enclosed. The event is raised at most once, after both corners.
        pt = New PointF((CSng(point.X - size.Width / 2.0)), CSng(point.Y - size.Height / 2.0))
        XMin = System.Math.Min(pt.X, XMin)
        YMin = System.Math.Min(pt.Y, YMin)
        XMax = System.Math.Max(pt.X, XMax)
        YMax = System.Math.Max(pt.Y, YMax)


        pt = New PointF((CSng(point.X + size.Width / 2.0)), CSng(point.Y + size.Height / 2.0))
        XMin = System.Math.Min(pt.X, XMin)
        YMin = System.Math.Min(pt.Y, YMin)
        XMax = System.Math.Max(pt.X, XMax)
        YMax = System.Math.Max(pt.Y, YMax)


        If Not (Me.Equals(before)) Then
            RaiseEvent BoundsChanged(Me)
        End If
    End Sub
    ''' <summary>
    ''' Compare the bounds of this aabb with the given one, and update the 
    ''' bounds if necessary so I contain both my original bounds and the new one.
    ''' </summary>
    ''' <param name='bounding_box'> another AABB</param>

    Public Sub Update(ByVal bounding_box As AxisAlignedBoundingBoxF)
        ' Nothing is ignored with no event and no exception.
        If bounding_box Is Nothing Then
            Return
        End If

        ' The snapshot must come before the setters run, or the comparison below could never
        ' detect a change.
        Dim before As AxisAlignedBoundingBoxF = Me.Clone()

        ' Compute a new AABB enclosing both the old and new ones:
        XMin = System.Math.Min(bounding_box.XMin, XMin)
        YMin = System.Math.Min(bounding_box.YMin, YMin)
        XMax = System.Math.Max(bounding_box.XMax, XMax)
        YMax = System.Math.Max(bounding_box.YMax, YMax)

        If Me.Equals(before) Then
            Return
        Else
            RaiseEvent BoundsChanged(Me)
        End If
    End Sub

    Public Shared Function isInfinity(ByVal aabb As AxisAlignedBoundingBoxF) As Boolean
        If aabb Is Nothing Then
            ' Nothing throws ArgumentException, not ArgumentNullException.
            Throw New ArgumentException("aabb must be not nothing!")
        End If
        If Single.IsInfinity(aabb.XMax) OrElse Single.IsInfinity(aabb.XMin) OrElse Single.IsInfinity(aabb.YMax) OrElse Single.IsInfinity(aabb.YMin) Then
            Return True
        Else
            Return False
        End If

    End Function
    Public Shared Function isNaN(ByVal aabb As AxisAlignedBoundingBoxF) As Boolean
        If aabb Is Nothing Then
            Throw New ArgumentException("aabb must be not nothing!")
        End If
        If Single.IsNaN(aabb.XMax) OrElse Single.IsNaN(aabb.XMin) OrElse Single.IsNaN(aabb.YMax) OrElse Single.IsNaN(aabb.YMin) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Returns a copy of this AABB.
    ''' </summary>
    ''' <returns>A copy of this AABB.</returns>

    Public Function Clone() As AxisAlignedBoundingBoxF
        ' This makes a copy of the values, rather than using 
        ' this AABB's reference equal. If the reference_equal routine is
        ' used, make sure to update it as necessary.
        Return New AxisAlignedBoundingBoxF(Me.XMin, Me.XMax, Me.YMin, Me.YMax)
    End Function
    ''' <summary>
    ''' Determines if the provided object is equal to this bounding box.
    ''' </summary>
    ''' <param name='obj'>An object.</param>
    ''' <returns> True if the object is equal to this aabb, false otherwise.</returns>

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Compare this AABB with another
        Dim aabb As AxisAlignedBoundingBoxF

        If Object.ReferenceEquals(Me, obj) Then
            Return True
        End If

        ' The runtime type must match exactly, so an instance of a derived type never equals a
        ' base instance.
        If (obj Is Nothing) OrElse Not (obj.GetType() Is Me.GetType()) Then
            Return False
        End If

        aabb = DirectCast(obj, AxisAlignedBoundingBoxF)

        ' Each bound is compared within 0.00001, matching the setter threshold.
        If (Not SingleHelper.SingleEquals(aabb.XMin, Me.XMin, 0.00001F)) OrElse (Not SingleHelper.SingleEquals(aabb.XMax, Me.XMax, 0.00001F)) Then
            Return False
        End If

        If Not SingleHelper.SingleEquals(aabb.YMin, Me.YMin, 0.00001F) Then
            Return False
        End If
        Return SingleHelper.SingleEquals(aabb.YMax, Me.YMax, 0.00001F)

    End Function

    Shared Sub New()
        ' Runs once before first use of the type. If validation throws, the type cannot be used in
        ' this application domain.
        LicenseManager.Validate(GetType(AxisAlignedBoundingBoxF))
    End Sub
End Class
End Namespace
