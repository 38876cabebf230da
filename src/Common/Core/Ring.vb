' Models one ring of a disc item, holding its holes, an optional slot, pivot points and fixed
' pivots, and announcing changes through INotifyPropertyChanged. Lock changes reach the ring along
' two routes. A hole's locked property fires through the hole collection, and the slot fires its
' own list-changed notice. Both end in OnLockedUpdated, which re-raises a single
' "LockedHoleListChanged" notice. Equality is decided by comparing CRC32 checksums of each ring's
' serialized form. Restore pulls values back from a RingBackup and then reconciles the hole
' collection and the slot with the backed-up objects.
Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core

    ''' <summary>
    ''' A ring in a disc item
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Ring
        Implements ICloneable, Interfaces.ICoreEntity, INotifyPropertyChanged

#Region "Events"
        ''' <summary>
        ''' Event thrown after a Slot is removed from a ring
        ''' </summary>
        ''' <param name="rng">The Ring that lost it's Slot</param>
        Public Event SlotRemoved(ByVal rng As Ring)

        ''' <summary>
        ''' Event thrown while a Slot is in the process of being removed from a ring
        ''' </summary>
        ''' <param name="rng">The Ring that is going to lose it's Slot</param>
        ''' <remarks>The actual Slot implementation is still a member of this ring at this point.</remarks>
        Public Event SlotChanging(ByVal rng As Ring)

#End Region

#Region "Constructors"
        ''' <summary>
        ''' The id goes straight into the field, so no PropertyChanged is raised during
        ''' construction. Both pivot lists start empty, while holes and undrilled holes are created
        ''' lazily on first read.
        ''' </summary>
        Public Sub New(ByVal id As String)
            _id = id
            PivotPoints = New List(Of Point3)
            _fixedPivots = New List(Of Pivot)
        End Sub
#End Region
#Region "Properties"
        Public Const PiContainsLockedHoles As String = "ContainsLockedHoles"

        Private _holes As HoleCollection

        Public ReadOnly Property Holes As HoleCollection
            Get
                ' The collection is built only once, on first access, so the lock handler is
                ' attached exactly once. After that, every element change is routed to
                ' HoleLockUpdated.
                If _holes Is Nothing Then
                    _holes = New HoleCollection(Me)
                    AddHandler _holes.ElementPropertyChanged, AddressOf HoleLockUpdated
                End If
                Return _holes
            End Get
        End Property

        Public Property plane As Plane3

        Public Property AutomaticallySequenced As Boolean

        Private _id As String
        Public Const ID_PROPERTY_IDENTIFIER As String = "Id"

        Public Property ID As String Implements Interfaces.ICoreEntity.ID
            Get
                Return _id
            End Get
            Set(value As String)
                ' The shared String.Equals accepts Nothing on either side. Assigning the current
                ' value raises no notification.
                If Not String.Equals(_id, value) Then
                    _id = value
                    OnPropertyChanged(ID_PROPERTY_IDENTIFIER)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Kerfing tijdens het inkorten, wordt opgeslagen via de inkort reeks
        ''' </summary>
        ''' <remarks></remarks>
        Private _slot As Slot
        Public Const PI_SLOT As String = "Slot"

        Public Property Slot As Slot
            Get
                ' Reading the slot fills in its back reference to this ring when that reference is
                ' Nothing.
                If _slot IsNot Nothing AndAlso _slot.Ring Is Nothing Then
                    _slot.Ring = Me
                End If
                Return _slot
            End Get
            Set(value As Slot)
                ' Object.Equals treats Nothing and Nothing as equal, so assigning an equal value
                ' returns before any event fires.
                If Object.Equals(value, _slot) Then Return

                ' SlotChanging is raised while the old slot is still stored, so listeners can
                ' still inspect it.
                RaiseEvent SlotChanging(Me)

                If _slot IsNot Nothing Then
                    ' The old slot is detached before the field is replaced. Without this, its
                    ' lock notices would keep reaching this ring.
                    RemoveHandler _slot.PropertyChanged, AddressOf ManuallyUpdatedChanged
                End If

                _slot = value

                If _slot IsNot Nothing Then
                    _slot.Ring = Me
                    AddHandler _slot.PropertyChanged, AddressOf ManuallyUpdatedChanged
                End If

                ' SlotRemoved fires only when the new value is Nothing, not when one slot replaces
                ' another. PropertyChanged for the slot always follows.
                If _slot Is Nothing Then
                    RaiseEvent SlotRemoved(Me)
                End If

                OnPropertyChanged(PI_SLOT)
            End Set
        End Property

        Public Property PivotPoints As List(Of Point3)
        Public Const PI_FIXEDPIVOTS As String = "FixedPivots"
        Public Const PI_USEFIXEDPIVOTS = "UseFixedPivots"

        Private _unDrilledHoles As List(Of Hole)

        ''' <summary>
        ''' Retrieve the Holes of this Ring that have not yet been drilled
        ''' </summary>
        ''' <remarks></remarks>
        Public Property UnDrilledHoles As List(Of Hole)
            Get
                ' The setter accepts Nothing, and the next read then replaces it with a new empty
                ' list.
                If _unDrilledHoles Is Nothing Then _unDrilledHoles = New List(Of Hole)
                Return _unDrilledHoles
            End Get
            Set(value As List(Of Hole))
                _unDrilledHoles = value
            End Set
        End Property

#End Region

        Public Overrides Function ToString() As String

            Return $"{ID}{Me.GetRingInfo()}"

        End Function

        Public Function Clone() As Ring

            ' The copy is produced by RingFactory.BinaryStreamClone rather than by copying fields
            ' here.
            Dim r As Ring = RingFactory.BinaryStreamClone(Me)

            Return r

        End Function

#Region "Equality"
        Public Shared Function Equals(one As Ring, other As Ring) As Boolean

            ' Two Nothing rings count as equal, and a single Nothing makes them unequal. Otherwise
            ' both rings are serialized with the same version value and their CRC32 checksums are
            ' compared.
            If one Is Nothing AndAlso other Is Nothing Then
                Return True
            End If

            If one Is Nothing OrElse other Is Nothing Then
                Return False
            End If

            Using m As New IO.MemoryStream
                Using ms2 As New IO.MemoryStream
                    RingSerialization.Write(one, m, CType(1000, iRing.Aegis.Base.Version))
                    RingSerialization.Write(other, ms2, CType(1000, iRing.Aegis.Base.Version))
                    Dim ch1 As New Encryption.CRC32
                    Dim ch2 As New Encryption.CRC32
                    Return ch1.Calculate(m) = ch2.Calculate(ms2)
                End Using
            End Using

        End Function
#End Region

        ''' <summary>
        ''' A ring can be restored to an earlier state, 
        ''' based on a backup performed using the method 
        ''' FRingItem.Backup
        ''' </summary>
        ''' <param name="backup"></param>
        ''' <remarks>
        ''' If the function RingItem.Backup has not been called
        ''' before calling Restore, the Restore method will fail!
        ''' 
        ''' The following topics are (not yet) restored
        '''   Kerfing
        '''   Cutting Sequence
        '''   Drilling operations
        '''   Locks
        '''   Punched holes
        ''' 
        ''' </remarks>
        Public Sub Restore(ByVal backup As RingBackup)

            ' A missing backup is rejected before any field is changed, so the ring stays
            ' untouched.
            If backup Is Nothing Then Throw New Exception("Backupdata kon niet worden verkregen")

            Me.ID = backup.DeepCopy.ID
            Me.AutomaticallySequenced = backup.DeepCopy.AutomaticallySequenced

            ' Each pivot point is cloned into a fresh list. FixedPivots and UnDrilledHoles, by
            ' contrast, take the backup's list objects directly.
            Me.PivotPoints = New List(Of Point3)
            For Each pp In backup.DeepCopy.PivotPoints
                Me.PivotPoints.Add(pp.Clone)
            Next
            Me.FixedPivots = backup.DeepCopy.FixedPivots

            ' The flag ends up meaning "the hole collection must be replaced with the backup's
            ' holes".
            Dim lHolesRestored As Boolean = False

            Me.plane = backup.DeepCopy.plane

            Me.UnDrilledHoles = backup.DeepCopy.UnDrilledHoles
            Me.UseFixedPivots = backup.DeepCopy.UseFixedPivots

            ' Every hole backup first restores its own hole's state, before the collection is
            ' compared.
            backup.HolesBackup.ForEach(Sub(h) h.Restore())
            lHolesRestored = True

            ' With equal counts, the loop stops at the first index whose hole object differs from
            ' the backup's. For example, 3 backed-up holes matching the 3 current instances leave
            ' the flag False and the collection untouched. With 3 backed-up holes against 4
            ' current ones, the loop is skipped and the flag stays True.
            If backup.HolesBackup.Count = Me.Holes.Count Then
                lHolesRestored = False
                For i As Integer = 0 To backup.HolesBackup.Count - 1

                    lHolesRestored = backup.HolesBackup(i).Hole IsNot Me.Holes(i)
                    If lHolesRestored Then Exit For

                Next
            End If

            If lHolesRestored Then
                ' The collection is emptied and refilled with the backup's hole objects, in backup
                ' order.
                Me.Holes.Clear()
                Me.Holes.AddRange(backup.HolesBackup.Select(Function(backupHole) backupHole.Hole).ToList)
            End If
            ' When the backup holds no slot, the current slot is left as it is.
            If backup.SlotBackup IsNot Nothing Then
                backup.SlotBackup.Restore()
                ' The assignment goes through the Slot setter, so the slot events and handler
                ' rewiring apply here too.
                Me.Slot = backup.SlotBackup.Slot
            End If
        End Sub

#Region "HoleLock management"
        Private Sub HoleLockUpdated(ByVal a As Object, ByVal b As System.ComponentModel.PropertyChangedEventArgs)
            ' Only the locked property of a hole is relayed; any other hole property change is
            ' ignored.
            If b.PropertyName = Hole.PiLocked Then
                OnLockedUpdated()
            End If
        End Sub
        Private Sub ManuallyUpdatedChanged(ByVal a As Object, ByVal b As System.ComponentModel.PropertyChangedEventArgs)
            ' This relays the slot's own list-changed notice under the same name this ring raises.
            If b.PropertyName = "LockedHoleListChanged" Then
                OnLockedUpdated()
            End If
        End Sub

        ''' <summary>
        ''' Alle gaten zijn vergrendeld
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AllHolesAreLocked As Boolean
            Get
                Dim lHoles As List(Of Hole) = Me.GetRingAndSlotHoles
                ' An empty hole list returns False explicitly, because All over an empty list
                ' would otherwise return True.
                If Not lHoles.Any Then
                    Return False
                End If

                Return lHoles.All(Function(h) h.IsLocked)
            End Get
        End Property

        ''' <summary>
        ''' Er bestaan vergrendelde gaten
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ContainsLockedHoles As Boolean
            Get
                ' Any returns False when there are no holes.
                Return Me.GetRingAndSlotHoles.Any(Function(h) h.IsLocked)
            End Get
        End Property


        Public Sub ManuallyUpdateHoleLocked(value As Boolean)
            Dim lHoles As New List(Of Hole)

            ' The ring's holes are combined with the slot's holes, when a slot exists, into one
            ' list. Each hole in that list then gets the same ManuallyLocked value.
            If Me.Holes IsNot Nothing AndAlso Me.Holes.Count > 0 Then
                lHoles.AddRange(Me.Holes)
            End If
            If Me.Slot IsNot Nothing AndAlso Me.Slot.Holes IsNot Nothing AndAlso Me.Slot.Holes.Count > 0 Then
                lHoles.AddRange(Me.Slot.Holes)
            End If

            For Each h In lHoles
                h.ManuallyLocked = value
            Next

        End Sub

        ''' <summary>
        ''' Alle gaten zijn gemarkeerd als Vergrendelbaar
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AllHolesCanBeUnlocked As Boolean
            Get
                Dim lHoles As List(Of Hole) = Me.GetRingAndSlotHoles
                ' As with AllHolesAreLocked, having no holes gives False rather than a vacuous
                ' True.
                If Not lHoles.Any Then
                    Return False
                End If

                Return lHoles.All(Function(h) h.CanBeUnlocked)
            End Get
        End Property

        ''' <summary>
        ''' Er bestaan in de Ring gaten die gemarkeerd zijn als Vergrendelbaar
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ContainsHolesThatCanBeUnlocked As Boolean
            Get
                Return Me.GetRingAndSlotHoles.Any(Function(h) h.CanBeUnlocked)
            End Get
        End Property

        ''' <summary>
        ''' Event cause when the HoleLock list change
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub OnLockedUpdated()
            ' This same property name is what ManuallyUpdatedChanged listens for on the slot, so a
            ' lock change is announced under one name whatever its source.
            OnPropertyChanged("LockedHoleListChanged")
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(ByVal propertyName As String)
            ' Listeners receive this ring as the sender.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
#End Region

#Region "ICloneable"
        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            ' This exposes the typed Clone through ICloneable as an Object.
            Return Me.Clone
        End Function
#End Region

        Public Property FixedPivots As List(Of Pivot)
            Get
                Return _fixedPivots
            End Get
            Set(value As List(Of Pivot))
                ' The check is on reference only: editing the current list in place raises
                ' nothing, and neither does assigning the same instance again.
                If _fixedPivots Is value Then Return
                _fixedPivots = value
                OnPropertyChanged("FixedPivots")
            End Set
        End Property

        Private _fixedPivots As List(Of Pivot)

#Region "Core Data around Ring"
        Public Property UseFixedPivots As Boolean
            Get
                Return _useFixedPivots
            End Get
            Set(value As Boolean)
                ' PropertyChanged is raised only when the value actually changes.
                If _useFixedPivots = value Then Return

                _useFixedPivots = value
                OnPropertyChanged("UseFixedPivots")
            End Set
        End Property

        Private _useFixedPivots As Boolean

#End Region

    End Class

End Namespace
