' Keeps lazily computed figures of one charge that are cleared when the charge reports changes,
' and builds backups of priming points, holes and rings for later restoring. Each view-model
' figure sits in a nullable field: a getter computes it on first read, and the change handlers set
' it back to Nothing so the next read computes it again. Each backup keeps a reference to the live
' object plus a copy taken when the backup is built. Its Restore passes the whole backup to the
' live object's own Restore, and nested backups for a ring's holes and a hole's charges are built
' at the same time.
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Common.Core

    ''' <summary>
    ''' Mass, VOD, linear charge concentration, primer count and detonator count each follow one
    ''' pattern: a field of Nothing means not yet computed, a Calculate method fills it and a Reset
    ''' method empties it.
    ''' </summary>
    Public Class ChargeViewModel
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' May be Nothing; then the getters return NaN or 0 without calling any calculation.
        ''' </summary>
        Private _Charge As Charge

        ''' <summary>
        ''' Figures of one charge; they are dropped when the charge or its priming points change.
        ''' </summary>
        Public Sub New(ByVal charge As Charge)
            _Charge = charge
            ' With no charge no handlers are attached, so the cached fields are never cleared and
            ' stay empty.
            If charge Is Nothing Then Return
            AddHandler charge.PropertyChanged, AddressOf Charge_PropertyChanged
            AddHandler charge.primingPoints.CollectionChanged, AddressOf PrimingPointList_CollectionChanged
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Public, so code outside this class can also raise a change notice; the class itself
        ''' passes only its PI_ constants.
        ''' </summary>
        Public Sub OnPropertyChanged(ByVal str As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
        End Sub

        Private Sub Charge_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Invalidation happens only while Pref.DeferredCalculationInProgress is True; at any
            ' other time a change leaves the cached figures as they are.
            If Not Pref.DeferredCalculationInProgress Then Exit Sub
            ' An empty property name means all properties changed. That case, and a change of VOD
            ' or density, clears the cached mass; the last two also clear VOD and concentration below.
            If e.PropertyName = "" OrElse e.PropertyName = Explosive.PI_EXPLOSIVETYPE OrElse e.PropertyName = Explosive.PI_LOADEDDENSITY Then
                ResetMass()
            End If
            ' For example, an empty name clears only Mass, while a PI_EXPLOSIVETYPE change clears
            ' Mass, VOD and linear charge concentration.
            If e.PropertyName = Explosive.PI_EXPLOSIVETYPE OrElse e.PropertyName = Explosive.PI_LOADEDDENSITY Then
                ResetVOD()
                ResetLinearChargeConcentration()
            End If
        End Sub

        ''' <summary>
        ''' Every collection change, of any kind, clears both counts; they are computed again on the
        ''' next read.
        ''' </summary>
        Private Sub PrimingPointList_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ResetPrimerCount()
            ResetDetonatorCount()
        End Sub

#Region "Scalar properties"
        Private _mass As Double?
        Public Const PI_MASS As String = "Mass"
        Public ReadOnly Property Mass As Double
            Get
                If Me._Charge Is Nothing Then Return Double.NaN
                ' A second HasValue check follows because the calculation may leave the field
                ' empty, in which case NaN is returned.
                If Not Me._mass.HasValue Then
                    CalculateMass()
                End If
                If Me._mass.HasValue Then
                    Return Me._mass.Value
                Else
                    Return Double.NaN
                End If
            End Get
        End Property

        Private _VOD As Double?
        Public Const PI_VOD As String = "VOD"
        Public ReadOnly Property VOD As Double
            Get
                If Me._Charge Is Nothing Then Return Double.NaN
                ' CalculateVOD exits without storing anything when the charge has no explosive, so
                ' VOD reads as NaN and each later read tries the calculation again.
                If Not Me._VOD.HasValue Then
                    CalculateVOD()
                End If
                If Me._VOD.HasValue Then
                    Return Me._VOD.Value
                Else
                    Return Double.NaN
                End If
            End Get
        End Property

        Private _LinearChargeConcentration As Double?
        Public Const PI_LCC As String = "LinearChargeConcentration"
        Public ReadOnly Property LinearChargeConcentration As Double
            Get
                If Me._Charge Is Nothing Then Return Double.NaN
                If Not Me._LinearChargeConcentration.HasValue Then
                    CalculateLinearChargeConcentration()
                End If
                If Me._LinearChargeConcentration.HasValue Then
                    Return Me._LinearChargeConcentration.Value
                Else
                    Return Double.NaN
                End If
            End Get
        End Property
#End Region

#Region "Vector properties"
        Private _PrimerCount As Integer?
        Public Const PI_PRIMER_COUNT As String = "PrimerCount"
        Public ReadOnly Property PrimerCount As Integer
            Get
                ' The counts are integers, so 0 takes the place of NaN for a missing charge or an
                ' empty result.
                If Me._Charge Is Nothing Then Return 0
                If Not Me._PrimerCount.HasValue Then
                    CalculatePrimerCount()
                End If
                If Me._PrimerCount.HasValue Then
                    Return Me._PrimerCount.Value
                Else
                    Return 0
                End If
            End Get
        End Property

        Private _DetonatorCount As Integer?
        Public Const PI_DETONATOR_COUNT As String = "DetonatorCount"
        Public ReadOnly Property DetonatorCount As Integer
            Get
                If Me._Charge Is Nothing Then Return 0
                If Not Me._DetonatorCount.HasValue Then
                    CalculateDetonatorCount()
                End If
                If Me._DetonatorCount.HasValue Then
                    Return Me._DetonatorCount.Value
                Else
                    Return 0
                End If
            End Get
        End Property
#End Region

        ''' <summary>
        ''' No null check is needed here because the Mass getter returns early when there is no
        ''' charge. Because the field is set before the event is raised, a listener that reads Mass
        ''' again gets the stored value.
        ''' </summary>
        Private Sub CalculateMass()
            Me._mass = Me._Charge.CalculateMass()
            OnPropertyChanged(PI_MASS)
        End Sub

        Private Sub CalculateVOD()
            If Me._Charge Is Nothing OrElse Me._Charge.Explosive Is Nothing Then Exit Sub
            ' The radius is doubled and scaled by 1000 before it is passed on; for example, a
            ' Radius of 0.045 passes 90 to GetVOD.
            Me._VOD = Me._Charge.Explosive.GetVOD(Me._Charge.Radius * 2000.0#)
            OnPropertyChanged(PI_VOD)
        End Sub

        Private Sub CalculateLinearChargeConcentration()
            If Me._Charge Is Nothing Then Exit Sub
            Me._LinearChargeConcentration = Me._Charge.CalculateLinearChargeConcentration()
            OnPropertyChanged(PI_LCC)
        End Sub

        Private Sub CalculatePrimerCount()
            If Me._Charge Is Nothing Then Exit Sub
            Me._PrimerCount = Me._Charge.primingPoints.CountPrimers()
            OnPropertyChanged(PI_PRIMER_COUNT)
        End Sub

        Private Sub CalculateDetonatorCount()
            If Me._Charge Is Nothing Then Exit Sub
            Me._DetonatorCount = Me._Charge.primingPoints.CountDetonators()
            OnPropertyChanged(PI_DETONATOR_COUNT)
        End Sub

        ''' <summary>
        ''' Each Reset raises an event only when a value was actually stored, so repeated resets and
        ''' resets of figures never read stay silent.
        ''' </summary>
        Private Sub ResetMass()
            If Not Me._mass.HasValue Then Exit Sub
            Me._mass = Nothing
            OnPropertyChanged(PI_MASS)
        End Sub

        Private Sub ResetVOD()
            If Not Me._VOD.HasValue Then Exit Sub
            Me._VOD = Nothing
            OnPropertyChanged(PI_VOD)
        End Sub

        Private Sub ResetLinearChargeConcentration()
            If Not Me._LinearChargeConcentration.HasValue Then Exit Sub
            Me._LinearChargeConcentration = Nothing
            OnPropertyChanged(PI_LCC)
        End Sub

        Private Sub ResetPrimerCount()
            If Not Me._PrimerCount.HasValue Then Exit Sub
            Me._PrimerCount = Nothing
            OnPropertyChanged(PI_PRIMER_COUNT)
        End Sub

        Private Sub ResetDetonatorCount()
            If Not Me._DetonatorCount.HasValue Then Exit Sub
            Me._DetonatorCount = Nothing
            OnPropertyChanged(PI_DETONATOR_COUNT)
        End Sub

    End Class

    ''' <summary>
    ''' Holds the live priming point and a clone made when the backup is built; the clone is given
    ''' the point's own Charge.
    ''' </summary>
    Public Class PrimingPointBackup
        Public ReadOnly Property PrimingPoint As PrimingPoint
        Public ReadOnly Property PrimingPointCopy As PrimingPoint

        Public Sub New(primingPoint As PrimingPoint)
            Me.PrimingPoint = primingPoint
            PrimingPointCopy = primingPoint.Clone(primingPoint.Charge)
        End Sub

        ''' <summary>
        ''' Throws when there is no point. Otherwise it hands this backup, and with it the copy, to
        ''' the point's own Restore.
        ''' </summary>
        Public Sub Restore()
            If Me.PrimingPoint Is Nothing Then Throw New Exception("Prímer nelze obnovit.")
            Me.PrimingPoint.Restore(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Holds the live hole, a deep copy and a ChargeBackup for each of the hole's charges, all
    ''' captured in the constructor.
    ''' </summary>
    Public Class HoleBackup
        Public ReadOnly Property Hole As Hole
        Public ReadOnly Property DeepCopy As Hole
        Public ReadOnly Property ChargesBackup As List(Of ChargeBackup)

        ''' <summary>
        ''' The copy keeps the hole's ring, which Restore puts back.
        ''' </summary>
        Public Sub New(hole As Hole)
            Me.Hole = hole
            DeepCopy = hole.Clone()
            ' Assigned after cloning, so the copy refers to the same Ring object as the live hole.
            DeepCopy.Ring = hole.Ring
            ' ChargeBackup objects are created here, one per charge, in the order of hole.Charges.
            ChargesBackup = hole.Charges.Select(Function(c) New ChargeBackup(c)).ToList()
        End Sub

        Public Sub Restore()
            If Me.Hole Is Nothing Then Throw New Exception("Vrt nelze obnovit.")
            Me.Hole.Restore(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Builds a tree of backups in one step: a copy of the ring, a HoleBackup for each hole (each
    ''' with its charge backups) and a SlotBackup when the ring has a slot.
    ''' </summary>
    Public Class RingBackup

        Public ReadOnly Property Ring As Ring

        Public ReadOnly Property DeepCopy As Ring

        Public ReadOnly Property HolesBackup As List(Of HoleBackup)

        Public ReadOnly Property SlotBackup As SlotBackup

        Public Sub New(ring As Ring)
            Me.Ring = ring
            DeepCopy = ring.Clone()
            HolesBackup = ring.Holes.Select(Function(h) New HoleBackup(h)).ToList()
            ' SlotBackup stays Nothing for a ring without a slot, so code that reads it during a
            ' restore must allow for Nothing.
            If ring.Slot IsNot Nothing Then SlotBackup = New SlotBackup(ring.Slot)
        End Sub

        ''' <summary>
        ''' Throws when there is no ring; otherwise the ring restores itself from this backup and
        ''' its nested hole and slot backups.
        ''' </summary>
        Public Sub Restore()
            If Me.Ring Is Nothing Then Throw New Exception("Prstenec nelze obnovit.")
            Me.Ring.Restore(Me)
        End Sub

    End Class

End Namespace
