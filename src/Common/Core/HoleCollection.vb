' Holds the holes of a ring, keeps each hole's Ring reference in step with the collection's parent
' ring, and relays events from the holes and their charges as events of the collection itself.
' Holes entering through OnCollectionChanged are wired by WireUpHoleElements, which sets their
' Ring and subscribes to their survey, charge and priming point events. Holes leaving, or cleared
' by ClearItems, are unwired by UnWireUpHoleElements, which sets Ring to Nothing and unsubscribes.
' Reorder moves the holes in place to match a position sort.
Option Strict On
Imports System.Linq
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
    Public Class HoleCollection : Inherits ObservableCollectionWithElementPropertyChanged(Of Hole)
        ''' <summary>
        ''' Shared with every wired hole as its Ring; the property setter pushes any new value down
        ''' to all current holes.
        ''' </summary>
        Private mParentRing As Ring

        Public Sub New(ByVal parentRing As Ring)
            mParentRing = parentRing
        End Sub

        ''' <summary>
        ''' The ring to which this hole collection belongs
        ''' </summary>
        ''' <remarks>
        ''' This property holds the ring to which this hole collection belongs.
        ''' The holes also inherit this reference.
        ''' </remarks>
        Public Property ParentRing As Ring
            Get
                Return mParentRing
            End Get
            Set(ByVal value As Ring)
                ' Reassigning the same ring returns early, so the holes are not walked again.
                If mParentRing Is value Then Exit Property
                mParentRing = value
                ' Items is walked directly and raises no change notifications. Holes added later
                ' get the ring from WireUpHoleElements.
                For Each h In Items
                    h.Ring = mParentRing
                Next
            End Set
        End Property

        ''' <summary>
        ''' Reaction to item clear
        ''' </summary>
        ''' <remarks>
        ''' Here we unhook from the event listeners on the hole elements.
        ''' </remarks>
        Protected Overrides Sub ClearItems()
            ' Holes are unwired here, before the base clears the list, because OnCollectionChanged
            ' only unwires holes listed in OldItems.
            For Each h In Me
                UnWireUpHoleElements(h)
            Next
            MyBase.ClearItems()
        End Sub

        ''' <summary>
        ''' Reaction to item set
        ''' </summary>
        ''' <param name="e">The event arguments</param>
        ''' <remarks>
        ''' Here we unhook from the event listeners on the removed holes and add event 
        ''' listeners to the hole elements of the new holes
        ''' </remarks>
        Protected Overrides Sub OnCollectionChanged(ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            ' Old items are unwired before new ones are wired. If a hole appears in both lists, as
            ' in a move, it ends up subscribed once, with its Ring restored to the parent ring.
            If e.OldItems IsNot Nothing Then
                For Each h As Hole In e.OldItems
                    UnWireUpHoleElements(h)
                Next
            End If
            If e.NewItems IsNot Nothing Then
                For Each h As Hole In e.NewItems
                    WireUpHoleElements(h)
                Next
            End If
            ' The base event is raised last, so listeners already see new holes with their Ring
            ' set and handlers attached.
            MyBase.OnCollectionChanged(e)
        End Sub

        Public Event HoleSurveyed(ByVal Sender As Object)
        Public Event SurveyedHolesRemoved(ByVal sender As Object)
        Public Event ChargePropertyChanged(ByVal sender As Object, _
                                           ByVal e As ObservableCollectionWithElementPropertyChanged(Of Charge).ElementPropertyChangedEventArgs)
        Public Event ChargeCollectionChanged(ByVal sender As Object, _
                                             ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Public Event PrimingPointPropertyChanged(sender As Object, _
                                                 e As ObservableCollectionWithElementPropertyChanged(Of PrimingPoint).ElementPropertyChangedEventArgs)
        Public Event PrimingPointsCollectionChanged(sender As Object, _
                                                    e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

        ''' <summary>
        ''' Remove event listeners from the elements of a hole
        ''' </summary>
        Private Sub UnWireUpHoleElements(ByVal tHole As Hole)
            ' A null hole is ignored on removal, while WireUpHoleElements throws for one on
            ' addition.
            If tHole Is Nothing Then Exit Sub
            tHole.Ring = Nothing

            RemoveHandler tHole.HoleSurveyed, AddressOf OnHoleSurveyed
            RemoveHandler tHole.SurveyedHoleRemoved, AddressOf OnSurveyedHoleRemoved
            RemoveHandler tHole.Charges.ElementPropertyChanged, AddressOf OnChargePropertyChanged
            RemoveHandler tHole.Charges.CollectionChanged, AddressOf OnChargeCollectionChanged
            RemoveHandler tHole.Charges.PrimingPointPropertyChanged, AddressOf OnPrimingPointPropertyChanged
            RemoveHandler tHole.Charges.PrimingPointsCollectionChanged, AddressOf OnPrimingPointsCollectionChanged
        End Sub
        ''' <summary>
        ''' Add event listeners to the elements of a hole
        ''' </summary>
        Private Sub WireUpHoleElements(ByVal tHole As Hole)
            If tHole Is Nothing Then Throw New Exception("Trying to add a null item to a hole collection")
            tHole.Ring = mParentRing
            AddHandler tHole.HoleSurveyed, AddressOf OnHoleSurveyed
            AddHandler tHole.SurveyedHoleRemoved, AddressOf OnSurveyedHoleRemoved
            AddHandler tHole.Charges.ElementPropertyChanged, AddressOf OnChargePropertyChanged
            AddHandler tHole.Charges.CollectionChanged, AddressOf OnChargeCollectionChanged
            AddHandler tHole.Charges.PrimingPointPropertyChanged, AddressOf OnPrimingPointPropertyChanged
            AddHandler tHole.Charges.PrimingPointsCollectionChanged, AddressOf OnPrimingPointsCollectionChanged
        End Sub

        Private Sub OnHoleSurveyed(ByVal sender As Object)
            ' Raised only when exactly one hole in the collection is surveyed. For example, with
            ' no surveyed holes, surveying one gives a count of 1 and raises the event; surveying
            ' a second gives 2 and raises nothing.
            Dim FirstSurvey As Boolean = HoleListExtension.GetSurveyedHoleCount(Me) = 1
            If FirstSurvey Then RaiseEvent HoleSurveyed(sender)
        End Sub

        Private Sub OnSurveyedHoleRemoved(sender As Object)
            ' Raised only when the collection no longer has any surveyed hole; removing one of
            ' several surveyed holes raises nothing.
            Dim noLongerSurveyed As Boolean = HoleListExtension.GetSurveyedHoleCount(Me) = 0
            If Not noLongerSurveyed Then Exit Sub
            RaiseEvent SurveyedHolesRemoved(sender)
        End Sub

        Private Sub OnChargePropertyChanged(ByVal sender As Object, _
                                            ByVal e As ObservableCollectionWithElementPropertyChanged(Of Charge).ElementPropertyChangedEventArgs)
            RaiseEvent ChargePropertyChanged(sender, e)
        End Sub

        Private Sub OnChargeCollectionChanged(ByVal sender As Object, _
                                              ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            RaiseEvent ChargeCollectionChanged(sender, e)
        End Sub

        Private Sub OnPrimingPointPropertyChanged(sender As Object, _
                                                  e As ObservableCollectionWithElementPropertyChanged(Of PrimingPoint).ElementPropertyChangedEventArgs)
            RaiseEvent PrimingPointPropertyChanged(sender, e)
        End Sub
        Private Sub OnPrimingPointsCollectionChanged(sender As Object, _
                                                     e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            RaiseEvent PrimingPointsCollectionChanged(sender, e)
        End Sub

        ''' <summary>
        ''' Flattens the sequences the selector returns for each hole into one sequence, by way of
        ''' LINQ's Enumerable.SelectMany.
        ''' </summary>
        Public Function SelectMany(ByVal selector As Func(Of Hole, IEnumerable(Of Hole))) As System.Collections.Generic.IEnumerable(Of Hole)
            Return Enumerable.SelectMany(Me, selector)
        End Function

        Public Sub Reorder(ByVal plane As CoordinatePlane3, ByVal drill_direction As Vector3)
            ' With no parent ring, sli is Nothing, and that value is passed to the sort.
            Dim sli = mParentRing?.Slot
            Dim nHoles As IEnumerable(Of Hole) = Core.HoleListExtension.SortHolesByPosition(Me.ToList(), plane, drill_direction, sli)
            ' Target positions are filled from last to first, and each Move shifts the holes in
            ' between. Example: [A,B,C] sorted to [C,A,B]. At index 2, B moves from 1 to 2, giving
            ' [A,C,B]. At index 1, A moves from 0 to 1, giving [C,A,B]. At index 0, C is already
            ' in place.
            For nIndex As Integer = nHoles.Count() - 1 To 0 Step -1
                Dim h As Hole = nHoles.ElementAtOrDefault(nIndex)
                ' A sorted entry that is not in the collection is skipped; this includes Nothing
                ' returned by ElementAtOrDefault.
                If Not Contains(h) Then Continue For
                Dim currentIndex As Integer = IndexOf(h)
                Dim shouldBeInPosition As Boolean = (currentIndex = nIndex)
                If shouldBeInPosition Then Continue For
                ' Each Move raises a collection change that passes through OnCollectionChanged.
                Move(currentIndex, nIndex)
            Next
        End Sub


    End Class
End Namespace
