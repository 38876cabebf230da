' Slot keeps one piece of a ring: its boundary path, identity, holes, pivot points, decks and toe,
' and it reports changes to its own state through PropertyChanged and custom events. Property
' setters compare the old and new values and notify only when something actually changes. The hole
' and deck collections are created on first access, and at that point their element and collection
' events are wired to handlers that re-raise them from the slot. Toe and outer holes are cached
' and recomputed after Restore or hole changes. Clone copies the slot by writing it with
' SlotSerialization and reading it back, and Restore copies state back from a SlotBackup.
Imports System.ComponentModel
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
    ''' <summary>
    ''' Slot class is a piece of a ring that contains information regarding shape, holes, pivot points and decks.
    ''' </summary>
    Public Class Slot
        Implements ICloneable, INotifyPropertyChanged

        'geometric information
        Public Const PI_RING As String = "Ring"
        ''' <summary>
        ''' Backing field for Ring; the setter also copies it into Holes.ParentRing.
        ''' </summary>
        Private vRing As Ring
        Public Const PI_BOUNDARY As String = "Boundary"
        Private _boundary As PathF


        'identification information
        Public Const PI_ID As String = "Id"
        Private _id As String
        Public Const PI_POSITION_INDEX As String = "Index"
        Private _index As Integer

        ''' <summary>
        ''' Notification name raised by OnLockedUpdated whenever a hole reports a change to its
        ''' locked property.
        ''' </summary>
        Public Const PiContainsLockedHoles As String = "ContainsLockedHoles"

        'additional information
        Private _errors As String
        Public Const PI_ERRORS As String = "ErrorData"
        ''' <summary>
        ''' Message of the exception Restore throws when given no backup.
        ''' </summary>
        Private Const HSlotIsNothing As String = "Cannot restore a slot from a backup that is Nothing."


        'Relations
        Private vHoles As HoleCollection
        Private vPivotPoints As List(Of Point3)
        Private vDecks As SlotDeckCollection

        'frame of reference information
        Private vCoordinates As CoordinatePlane3
        Public Const PI_COORDINATES_PLANE As String = "Coordinates"

        'Altimetry
        Private vToe As Point3

        Public Const PI_TOE As String = "Toe"

#Region "Variables"
        ''' <summary>
        ''' Cache behind OuterHoles; Restore sets it to Nothing so the next read rebuilds it.
        ''' </summary>
        Private vOuterHoles As Hole()
        ''' <summary>
        ''' Created on first use by SequenceMapping; GetPatternHoleSequence falls back to it when no
        ''' pattern hole is found.
        ''' </summary>
        Private vdSequenceMapping As Dictionary(Of Hole, Integer)

#End Region

        ''' <summary>
        ''' Stores the coordinates and id directly without raising PropertyChanged; holes, decks,
        ''' pivots and mappings are created on first access.
        ''' </summary>
        Public Sub New(ByVal coordinates As CoordinatePlane3, ByVal id As String)
            vCoordinates = coordinates
            _id = id
        End Sub
#Region "Properties"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Re-raised from the deck collection with that collection's sender and arguments.
        ''' </summary>
        Public Event SlotDeckCollectionElementPropertyChanged(sender As Object, e As ObservableCollectionWithElementPropertyChanged(Of SlotDeck).ElementPropertyChangedEventArgs)
        Public Event SlotDeckCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        ''' <summary>
        ''' Raised only through OnSlotReloaded and OnSlotHolesUpdated, which nothing in this class
        ''' calls itself.
        ''' </summary>
        Public Event SlotReloaded(sender As Object)
        Public Event SlotHolesUpdated(sender As Object)

#End Region

        Public Sub OnPropertyChanged(str As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
        End Sub

        Public Sub OnSlotReloaded()
            RaiseEvent SlotReloaded(Me)
        End Sub

        Public Sub OnSlotHolesUpdated()
            RaiseEvent SlotHolesUpdated(Me)
        End Sub

        ''' <value>Ring to which this slot passport belongs.</value>
        Public Property Ring As Ring
            Get
                Return Me.vRing
            End Get
            Set(ByVal Value As Ring)
                ' Reference comparison; assigning the same instance exits without notifying and
                ' without touching Holes.ParentRing.
                Dim b As Boolean = vRing Is Value
                If Not b Then
                    Me.vRing = Value
                Else
                    Exit Property
                End If

                ' If Holes has not been created yet, this access creates it from the new ring, and
                ' the assignment then sets the same ring again.
                Holes.ParentRing = Me.vRing

                OnPropertyChanged(PI_RING)

            End Set
        End Property

        ''' <value>Polyline of the Slot Cross-Section.</value>
        Public Property Boundary As PathF
            Get
                Return Me._boundary
            End Get
            Set(ByVal Value As PathF)
                ' Reference comparison, so an equal but distinct PathF still replaces the field
                ' and raises the notification.
                Dim b As Boolean = Me._boundary Is Value
                If Not b Then
                    Me._boundary = Value
                Else
                    Exit Property
                End If
                OnPropertyChanged(PI_BOUNDARY)
            End Set
        End Property

        Public Property Id As String
            Get
                Return Me._id
            End Get
            Set(ByVal Value As String)
                ' Shared String.Equals treats two Nothing values as equal but Nothing and an empty
                ' string as different, so switching between them notifies.
                Dim b As Boolean = Not String.Equals(Me._id, Value)
                If Not b Then
                    Exit Property
                End If

                Me._id = Value

                OnPropertyChanged(PI_ID)

            End Set
        End Property

        Public Property Index As Integer
            Get
                Return Me._index
            End Get
            Set(ByVal Value As Integer)
                Dim b As Boolean = (Me._index <> Value)
                If Not b Then
                    Exit Property
                End If
                Me._index = Value
                OnPropertyChanged(PI_POSITION_INDEX)
            End Set
        End Property

        Public ReadOnly Property AllHolesAreLocked As Boolean
            Get
                ' Without this guard, All would return True for an empty collection; an empty slot
                ' therefore reports False.
                If Not Holes.Any Then
                    Return False
                End If
                Return Me.Holes.All(Function(h) h.IsLocked())
            End Get
        End Property

        Public ReadOnly Property ContainsLockedHoles() As Boolean
            Get
                ' Any stops at the first locked hole, so the query does not scan the whole
                ' collection once a match is found.
                Dim lockedHoles = From h As Hole In Me.Holes Where h.IsLocked
                If Not lockedHoles.Any Then
                    Return False
                End If
                Return True
            End Get
        End Property

        Public Sub ManuallyUpdateHoleLocked(value As Boolean)
            ' If no hole collection exists yet, reading Holes creates an empty one and the loop
            ' does nothing.
            For Each oHole As Hole In Me.Holes
                oHole.ManuallyLocked = value
            Next
        End Sub

        Public ReadOnly Property AllHolesCanBeUnlocked As Boolean
            Get
                ' Same empty rule as AllHolesAreLocked: no holes gives False, not the vacuous True
                ' of All.
                If Not Holes.Any Then
                    Return False
                End If
                Return Me.Holes.All(Function(h) h.CanBeUnlocked())
            End Get
        End Property

        Public ReadOnly Property ContainsHolesThatCanBeUnlocked As Boolean
            Get
                Return Me.Holes.Any(Function(h) h.CanBeUnlocked())
            End Get
        End Property

        Public Sub OnLockedUpdated()
            OnPropertyChanged(PiContainsLockedHoles)
        End Sub

        Private Sub OnHoleLockedPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Wired up in the Holes getter; other hole property changes are ignored, so only
            ' locking changes produce the ContainsLockedHoles notification.
            Dim notify As Boolean = e.PropertyName = Hole.PiLocked
            If Not notify Then
                Exit Sub
            End If
            OnLockedUpdated()
        End Sub

        Public Property ErrorData As String
            Get
                Return Me._errors
            End Get
            Set(ByVal Value As String)
                Dim b As Boolean = String.Equals(Me._errors, Value)
                If b Then
                    Exit Property
                End If
                Me._errors = Value

                OnPropertyChanged(PI_ERRORS)

            End Set
        End Property

        Public ReadOnly Property Holes As HoleCollection
            Get
                ' The check ensures the handler is attached once, because later calls find the
                ' field set. A collection created before Ring is assigned starts with a Nothing
                ' ring until the Ring setter fixes ParentRing.
                If Me.vHoles Is Nothing Then
                    Me.vHoles = New HoleCollection(Me.Ring)
                    AddHandler vHoles.ElementPropertyChanged, AddressOf OnHoleLockedPropertyChanged
                End If

                Return Me.vHoles
            End Get
        End Property

        Public ReadOnly Property PivotPoints As List(Of Point3)
            Get
                If Me.vPivotPoints Is Nothing Then
                    Me.vPivotPoints = New List(Of Point3)()
                End If
                Return Me.vPivotPoints
            End Get
        End Property

        Public ReadOnly Property Decks As SlotDeckCollection
            Get
                If Me.vDecks Is Nothing Then
                    ' The collection receives this slot as its owner; both handlers only forward
                    ' events.
                    Me.vDecks = New SlotDeckCollection(Me)
                    AddHandler vDecks.ElementPropertyChanged, AddressOf OnSlotDeckCollectionElementPropertyChanged
                    AddHandler vDecks.CollectionChanged, AddressOf OnSlotDeckCollectionChanged
                End If
                Return Me.vDecks
            End Get
        End Property

        ''' <value>Coordinates of the Slot in the Ring Coordinates Plane.</value>
        Public ReadOnly Property Coordinates() As CoordinatePlane3
            Get
                Return Me.vCoordinates
            End Get
        End Property

        ''' <value>Toe position.</value>
        Public ReadOnly Property Toe As Point3
            Get
                ' Computed once through GetToePosition and cached; clearHolesAndPivots and Restore
                ' reset it. If GetToePosition returns Nothing, it runs again on every read.
                If Me.vToe IsNot Nothing Then
                Else
                    Me.vToe = Me.GetToePosition
                End If

                Return Me.vToe
            End Get
        End Property


        ''' <value> Return Outer Hole(s) </value>
        Public ReadOnly Property OuterHoles As Hole()
            Get
                ' Only the first cached hole is checked. After clearHolesAndPivots empties Holes,
                ' that hole is no longer contained, so the next read rebuilds the cache.
                If vOuterHoles Is Nothing OrElse Not Holes.Contains(vOuterHoles(0)) Then

                    vOuterHoles = Me.GetOutterHoles()

                End If
                Return vOuterHoles
            End Get

        End Property

        Public ReadOnly Property SequenceMapping As Dictionary(Of Hole, Integer)
            Get
                If vdSequenceMapping Is Nothing Then
                    vdSequenceMapping = New Dictionary(Of Hole, Integer)
                End If
                Return vdSequenceMapping
            End Get
        End Property

        ''' <summary>
        ''' The reference is read-only, but Restore replaces its entries in place;
        ''' GetSlotPatternHole uses its values as positions in a pattern's Holes list.
        ''' </summary>
        Public ReadOnly Property SlotPatternHoleIndexMapping As New Dictionary(Of Hole, Integer)

#Region "Methods"
        ''' <summary>
        ''' Decks, SlotPatternHoleIndexMapping and the OuterHoles cache are left as they are; Toe is
        ''' reset so it recomputes.
        ''' </summary>
        Public Sub clearHolesAndPivots()
            Me.Holes.Clear()
            Me.PivotPoints.Clear()
            Me.SequenceMapping.Clear()
            Me.vToe = Nothing
        End Sub

        ''' <summary>
        ''' Lookup order is the pattern hole's Sequence, tried only when the index map has entries,
        ''' then SequenceMapping, then -1. Example: with an empty index map and SequenceMapping
        ''' {h→3}, the result is 3.
        ''' </summary>
        Public Function GetPatternHoleSequence(drilledHole As Hole, sPattern As SlotPattern) As Integer
            If Me.SlotPatternHoleIndexMapping.Count > 0 Then
                Dim patternHole = GetSlotPatternHole(drilledHole, sPattern)
                If patternHole IsNot Nothing Then
                    Return patternHole.Sequence
                End If
            End If

            If Me.SequenceMapping.Count > 0 Then
                If Me.SequenceMapping.ContainsKey(drilledHole) Then
                    Return Me.SequenceMapping(drilledHole)
                End If
            End If

            Return -1

        End Function

        Public Function GetSlotPatternHole(drilledHole As Hole, sPattern As SlotPattern) As SlotPatternHole
            If drilledHole Is Nothing Then
                Return Nothing
            End If
            ' An index is used only when it lies inside the pattern's list. Example: index 5
            ' against 4 pattern holes falls through to the ID scan below.
            If Me.SlotPatternHoleIndexMapping.ContainsKey(drilledHole) Then
                Dim index = Me.SlotPatternHoleIndexMapping(drilledHole)
                If index < sPattern.Holes.Count Then
                    Return sPattern.Holes(index)
                End If
            End If

            ' Returns the first pattern hole whose ID equals the drilled hole's Id, so duplicate
            ' IDs always resolve to the earliest one.
            For Each patternHole In sPattern.Holes
                If patternHole.ID = drilledHole.Id Then
                    Return patternHole
                End If
            Next
            Return Nothing
        End Function

        Public Function HasIssueOfMapping(sPattern As SlotPattern) As Boolean
            Dim mappingIssue As Boolean = False

            ' Reports a problem only when there is no index map and the pattern repeats an ID,
            ' because then the ID scan cannot tell the duplicates apart. Example: IDs A, B, A
            ' group into A with a count of 2, giving True.
            If Me.SlotPatternHoleIndexMapping.Count = 0 Then
                Dim holeGroups = sPattern.Holes.GroupBy(Function(x) x.ID)

                Dim occurences = holeGroups.Where(Function(g) g.Count > 1).Count

                If occurences > 0 Then
                    mappingIssue = True
                End If
            End If

            Return mappingIssue
        End Function

#End Region

#Region "Implementation"
        ''' <summary>
        ''' Creates a new object that is a copy of the current instance.
        ''' </summary>
        ''' <returns>A new object that is a copy of this instance.</returns>
        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            ' Delegates to the typed Clone.
            Return Me.Clone
        End Function

        ''' <summary>
        ''' Creates a new object that is a copy of the current instance.
        ''' </summary>
        ''' <returns>A new object that is a copy of this instance.</returns>
        Public Function Clone() As Slot
            ' The copy holds only what SlotSerialization writes and reads; seeking back to the
            ' start is required because writing leaves the stream position at its end.
            Dim objMStream As New System.IO.MemoryStream
            SlotSerialization.Write(Me, objMStream, CType(1000, iRing.Aegis.Base.Version))
            objMStream.Seek(0, System.IO.SeekOrigin.Begin)
            Clone = SlotSerialization.Read(objMStream)
        End Function

#End Region

        Public Overrides Function ToString() As String
            Return Me.Id
        End Function


        Public Sub Restore(backup As SlotBackup)

            If backup Is Nothing Then
                Throw (New Exception(HSlotIsNothing))
            End If


            ' Boundary, ErrorData, Id and Index go through their setters and notify only on
            ' change; the coordinates are written straight to the field without any notification.
            Me.Boundary = backup.DeepCopy.Boundary

            Me.vCoordinates = backup.DeepCopy.Coordinates

            Me.ErrorData = backup.DeepCopy.ErrorData

            Me.Id = backup.DeepCopy.Id
            Me.Index = backup.DeepCopy.Index
            PivotPoints.Clear()
            PivotPoints.AddRange(backup.DeepCopy.PivotPoints)

            ' Runs after PivotPoints and before the holes, so a changed ring reaches
            ' Holes.ParentRing before the hole list is compared.
            Ring = backup.DeepCopy.Ring
            SequenceMapping.Clear()
            For Each kvp As KeyValuePair(Of Hole, Integer) In backup.DeepCopy.SequenceMapping
                SequenceMapping.Add(kvp.Key, kvp.Value)
            Next
            Me.SlotPatternHoleIndexMapping.Clear()

            For Each kvp As KeyValuePair(Of Hole, Integer) In backup.DeepCopy.SlotPatternHoleIndexMapping
                Me.SlotPatternHoleIndexMapping.Add(kvp.Key, kvp.Value)
            Next

            ' Each hole's own state is restored before the collection is compared.
            backup.HolesBackup.ForEach(Sub(h) h.Restore())

            ' The collection is rebuilt only if the count differs or any position holds a
            ' different instance. Example: the same holes in a new order are cleared and re-added
            ' in backup order.
            Dim holesChanged As Boolean = True
            If backup.HolesBackup.Count = Me.Holes.Count Then

                holesChanged = False
                Dim count = backup.HolesBackup.Count - 1
                For i As Integer = 0 To count
                    holesChanged = Not backup.HolesBackup(i).Hole Is Me.Holes(i)
                    If holesChanged Then
                        Exit For
                    End If
                Next
            End If

            If holesChanged Then
                Holes.Clear()
                Holes.AddRange(backup.HolesBackup.Select(Function(backupHole) backupHole.Hole).ToList())
            End If

            ' Decks follow the same restore, compare-by-position and rebuild steps as holes.
            backup.SlotDecksBackup.ForEach(Sub(h) h.Restore())

            Dim deckChanged As Boolean = True
            If backup.SlotDecksBackup.Count = Me.Decks.Count Then

                deckChanged = False
                Dim count = backup.SlotDecksBackup.Count - 1
                For i As Integer = 0 To count
                    deckChanged = Not backup.SlotDecksBackup(i).SlotDeck Is Me.Decks(i)
                    If deckChanged Then
                        Exit For
                    End If
                Next
            End If

            If deckChanged Then
                Decks.Clear()
                Decks.AddRange(backup.SlotDecksBackup.Select(Function(slotDeckBackup) slotDeckBackup.SlotDeck).ToList())
            End If

            ' Both caches depend on the holes, so they are dropped and recomputed on the next
            ' read.
            Me.vToe = Nothing
            Me.vOuterHoles = Nothing

        End Sub

        Private Sub OnSlotDeckCollectionElementPropertyChanged(sender As Object, e As ObservableCollectionWithElementPropertyChanged(Of SlotDeck).ElementPropertyChangedEventArgs)
            ' The original sender is kept, so subscribers receive the deck collection rather than
            ' this slot as the sender.
            RaiseEvent SlotDeckCollectionElementPropertyChanged(sender, e)
        End Sub

        Private Sub OnSlotDeckCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            RaiseEvent SlotDeckCollectionChanged(sender, e)
        End Sub

    End Class
End Namespace
