Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math
Namespace Common.Core
Public Class Charge
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal str As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
    End Sub

    Dim _hole As Hole

    ''' <summary>
    ''' charge is, permanently, for as long as the charge object exists, 
    ''' attached to it's hole object.
    ''' charge has no knowledge of the hole axis/polyline and therefore, 
    ''' coordinates of hole and charge are read from charge.hole
    ''' </summary>
    Public Property Hole As Hole
        Get
            Return _hole
        End Get
        Set(value As Hole)
            If _hole Is value Then Return
            _hole = value
        End Set
    End Property

    Private _BlastId As Integer
    Public Const PI_BLAST_INDEX As String = "BlastId"
    Public Property BlastId As Integer
        Get
            Return _BlastId
        End Get
        Set(value As Integer)
            If value = _BlastId Then
                Exit Property
            End If
            _BlastId = value
            OnPropertyChanged(NameOf(BlastId))
        End Set
    End Property

    Public Property Sequence As Integer

    Public Property RelativeSequence As Integer

    Dim _primigingPoints As PrimingPointCollection

    ''' <summary>
    ''' Priming points of the charge.
    ''' </summary>
    ''' <value>Each item is and end of a primer/detonator</value>
    Public ReadOnly Property primingPoints As PrimingPointCollection

        Get
            ' Created on first use and bound to this charge, so the collection is never Nothing.
            If _primigingPoints Is Nothing Then
                _primigingPoints = New PrimingPointCollection(Me)

            End If
            Return _primigingPoints
        End Get

    End Property

    Private _radius As Double
    Public Const PI_RADIUS As String = "Radius"
    Public Overridable Property Radius As Double
        Get
            Return _radius
        End Get
        Set(value As Double)
            ' A NaN radius never compares equal, so setting NaN always raises PropertyChanged.
            If _radius = value Then
                Exit Property
            End If
            _radius = value
            OnPropertyChanged(NameOf(Radius))
        End Set
    End Property

    Private _explosive As Explosive
    Public Const PI_EXPLOSIVE As String = "Explosive"
    Public Overridable Property Explosive As Explosive
        Get
            Return _explosive
        End Get
        Set(value As Explosive)
            ' Compares by reference, so an equal but different Explosive object still counts as a
            ' change.
            If _explosive Is value Then
                Exit Property
            Else
                _explosive = value
                OnPropertyChanged(NameOf(Explosive))
            End If

        End Set
    End Property

    '''<summary>Polyline descibing profile of charge.</summary>
    Private _polyline As Polyline
    Public Const PI_POLYLINE As String = "chargePolyline"

    Private _cachedValue1 As LazyValue(Of Double)
    Private _cachedValue2 As LazyValue(Of Double)
    Private _cachedValue3 As LazyValue(Of Double)
    Private _cachedValue4 As LazyValue(Of Double)
    Private _cachedValue5 As LazyValue(Of Double)

    ''' <summary>
    ''' A new charge is in no blast (BlastId -1). Mass and VOD are cached until the profile, radius
    ''' or explosive changes.
    ''' </summary>
    Public Sub New(ByVal chargePolyline As Polyline, ByVal explosive As Explosive, ByVal radius As Double)
        _polyline = chargePolyline
        _explosive = explosive
        _radius = radius
        _BlastId = -1
        _cachedValue1 = New LazyValue(Of Double)(Me, {PI_POLYLINE, PI_RADIUS, PI_EXPLOSIVE}, Function() Me.CalculateMass())
        _cachedValue2 = New LazyValue(Of Double)(Me, {PI_RADIUS, PI_EXPLOSIVE}, Function() Me.CalculateVOD())
        _cachedValue3 = New LazyValue(Of Double)(Me, {PI_POLYLINE, PI_RADIUS}, Function() Me.CalculateVolume())
        _cachedValue4 = New LazyValue(Of Double)(Me, {PI_POLYLINE, PI_RADIUS, PI_EXPLOSIVE}, Function() Me.CalculateMassRelativeToAnfo())
        _cachedValue5 = New LazyValue(Of Double)(Me, {PI_RADIUS, PI_EXPLOSIVE}, Function() Me.CalculateLinearChargeConcentration())
    End Sub

    ''' <summary>Mass of explosive in the charge (kg).</summary>
    Public ReadOnly Property mass As Double
        Get
            Return _cachedValue1.Value
        End Get
    End Property

    ''' <summary>Velocity of detonation at the charge diameter (m/s).</summary>
    Public ReadOnly Property VOD As Double
        Get
            Return _cachedValue2.Value
        End Get
    End Property

    ''' <summary>Volume of the charge (m3).</summary>
    Public ReadOnly Property volume As Double
        Get
            Return _cachedValue3.Value
        End Get
    End Property

    ''' <summary>Mass weighted by the explosive's weight strength, as kg of ANFO.</summary>
    Public ReadOnly Property massRelativeToAnfo As Double
        Get
            Return _cachedValue4.Value
        End Get
    End Property

    ''' <summary>Mass of explosive per metre of charge (kg/m).</summary>
    Public ReadOnly Property linearChargeConcentration As Double
        Get
            Return _cachedValue5.Value
        End Get
    End Property
    Public Property chargePolyline As Polyline
        Get
            Return _polyline
        End Get
        Set(value As Polyline)
            If value Is _polyline Then
                Exit Property
            End If
            _polyline = value
            ' A removed or zero-length profile leaves no place for primers or detonators, so they
            ' are dropped.
            If _polyline Is Nothing OrElse _polyline.length = 0 Then
                primingPoints.Clear()
            End If
            OnPropertyChanged(NameOf(chargePolyline))
        End Set
    End Property


    Public Property From As Double
        Get
            ' NaN instead of an exception, so the depth can be read for a charge that is not in a
            ' hole.
            If Hole Is Nothing Then
                Return Double.NaN
            End If
            Return Hole.Polyline.getProjectionComponent(Me.collar)
        End Get
        Set(value As Double)
            If Hole Is Nothing Then
                Throw New Exception("charge must be in hole before From can be set")
            End If
            ' Values are clamped to 0..Hole.length rather than rejected.
            If value < 0.0 Then
                value = 0.0
            End If
            If value > Hole.length Then value = Hole.length
            ' Reading [To] goes through toe, which throws if no charge polyline exists yet, so a
            ' first section cannot be created through From.
            chargePolyline = Hole.Polyline.CloneSection(value, [To])
        End Set
    End Property


    Public Sub UpdatePolyline(original_hole_length As Double, original_from As Double, original_to As Double)
        If Hole Is Nothing Then
            Return
        End If
        ' Keeps the charge at the same distance from the end of the hole: a hole growing from 10
        ' to 12 moves a 6..9 section to 8..11.
        Dim delta As Double = Hole.length - original_hole_length
        chargePolyline = Hole.Polyline.CloneSection(original_from + delta, original_to + delta)
    End Sub
    Public Property [To] As Double
        Get
            If Hole Is Nothing Then
                Return Double.NaN
            End If
            Return Hole.Polyline.getProjectionComponent(Me.toe)
        End Get
        Set(value As Double)
            If Hole Is Nothing Then
                Throw New Exception("charge must be in hole for To to be set.")
            End If
            If value < 0.0 Then
                value = 0.0
            End If
            If value > Hole.length Then
                value = Hole.length
            End If
            ' Keeps the current start and moves only the end; reading From needs an existing
            ' charge polyline.
            chargePolyline = Hole.Polyline.CloneSection(Me.From, value)
        End Set
    End Property
    ''' <summary>First point of polyline.</summary>
    ''' <value>tip</value>
    Public ReadOnly Property collar As Point3
        Get
            If _polyline Is Nothing OrElse _polyline.Points Is Nothing Then
                Throw New Exception("collar can only be extracted if valid _polyline exists.")
            End If
            Return _polyline.Points.FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property toe As Point3
        Get
            If _polyline Is Nothing OrElse _polyline.Points Is Nothing Then
                Throw New Exception("collar can only be extracted if valid _polyline exists.")
            End If
            Return _polyline.Points.LastOrDefault
        End Get
    End Property
    ''' <summary>Length of the charge polyline.</summary>
    Public ReadOnly Property length As Double
        Get
            ' Throws if chargePolyline has not been set.
            Return chargePolyline.Length
        End Get
    End Property

    Public ReadOnly Property primerCount As Integer
        Get
            Return primingPoints.CountPrimers
        End Get
    End Property
    Public ReadOnly Property detonatorCount As Integer
        Get
            Return primingPoints.CountDetonators
        End Get
    End Property

    ''' <summary>As a convenience, handle the load-in of priming points in this container object to hide the association. See also comment under PrimingPoint class.</summary>
    ''' <param name="other">Copy contents of other list into primingPoints without disturbing referenced PPs.</param>
    Public Sub LoadPrimingPoints(other As List(Of PrimingPoint))
        ' Nothing leaves the priming points untouched; an empty list clears them.
        If other Is Nothing Then
            Exit Sub
        End If
        primingPoints.Clear()
        primingPoints.AddRange(other)
    End Sub

    Public Sub Restore(backup As ChargeBackup)
        Dim changedReferences As Boolean
        If backup Is Nothing Then Throw New Exception("Cannot restore a charge from a backup that is Nothing.")
        ' Hole, Sequence and RelativeSequence raise no PropertyChanged, so listeners only hear
        ' about the other restored values.
        Me.Hole = backup.ChargeCopy.Hole
        Me.BlastId = backup.ChargeCopy.BlastId
        ' Setting an empty or Nothing polyline here also clears the priming points, before they
        ' are re-attached below.
        Me.chargePolyline = backup.ChargeCopy.chargePolyline
        Me.Explosive = backup.ChargeCopy.Explosive
        Me.Radius = backup.ChargeCopy.Radius
        Me.RelativeSequence = backup.ChargeCopy.RelativeSequence
        Me.Sequence = backup.ChargeCopy.Sequence
        ' we actually do not restore clones of the primer because they may be referenced in other charges, so the copy's list is ingored. Instead, we re-attach originals that we have remembered.
        changedReferences = True
        If backup.PrimingPointsBackup.Count = primingPoints.Count Then
            changedReferences = False
            For i = 0 To backup.PrimingPointsBackup.Count - 1
                ' The order check stops at the first slot whose priming point is not the same
                ' object as the remembered one; the list is then rebuilt.
                changedReferences = backup.PrimingPointsBackup.Item(i).PrimingPoint IsNot primingPoints.Item(i)
                If changedReferences Then Exit For
            Next
        End If
        If changedReferences Then
            primingPoints.Clear()
            ' AddWithoutOrdering keeps the remembered order, so the slot positions match the
            ' backup list for the next restore.
            For Each pp In backup.PrimingPointsBackup.Select(Function(ppBackup) ppBackup.PrimingPoint)
                primingPoints.AddWithoutOrdering(pp)
            Next
        End If
        ' Runs even when the references are unchanged, so every remembered priming point gets its
        ' own saved state back.
        backup.PrimingPointsBackup.ForEach(Sub(pp) pp.Restore)
    End Sub

End Class
End Namespace
