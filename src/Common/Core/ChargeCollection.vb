' Holds the charges of one hole and keeps each one bound to that hole. Adding a charge sets its
' hole and measures its From and To along the hole from its collar and toe. Collection changes
' attach or detach each charge's priming-point handlers, so priming-point changes are re-raised as
' this collection's two events. ReplaceChargesFrom rebuilds the charges from another collection
' using sections of this hole's polyline.
Imports System.Collections.Specialized
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
Public Class ChargeCollection
    Inherits ObservableCollectionWithElementPropertyChanged (Of Charge)

    ''' <summary>
    ''' Set once by the constructor; every added charge gets this hole.
    ''' </summary>
    Private _hole As Hole

    Public Sub New(hole As Hole)
        _hole = hole
    End Sub

    Public Event PrimingPointPropertyChanged (sender As Object, e As ObservableCollectionWithElementPropertyChanged (Of PrimingPoint).ElementPropertyChangedEventArgs)
    Public Event PrimingPointsCollectionChanged (sender As Object, e As NotifyCollectionChangedEventArgs)

    Protected Overrides Sub OnCollectionChanged (e As NotifyCollectionChangedEventArgs)
        ' Either item list can be Nothing, so each is checked before it is walked.
        If e.OldItems Is Nothing = False Then
            For Each item As Charge In e.OldItems
                removeChargeHandler (item)
            Next
        End If

        If e.NewItems Is Nothing = False Then
            For Each item As Charge In e.NewItems
                addChargeHandler (item)
            Next
        End If

        MyBase.OnCollectionChanged (e)
    End Sub

    ''' <summary>
    ''' Clearing goes through here so each charge is unhooked and loses its hole before the base
    ''' clears the items.
    ''' </summary>
    Protected Overrides Sub ClearItems ()
        For Each ch As Charge In Me
            removeChargeHandler (ch)
        Next
        MyBase.ClearItems()
    End Sub

    Public Overrides Sub Add (c As Charge)
        If c Is Nothing Then Return
        ' The hole is set before projecting, so From and To are measured on this hole.
        c.Hole = _hole
        c.From = _hole.getProjectionComponentInsideHole (c.collar)
        c.To = _hole.getProjectionComponentInsideHole (c.toe)
        MyBase.Add (c)
    End Sub

    Public Sub ReplaceChargesFrom (otherCharges As ChargeCollection)
        If otherCharges Is Nothing Then Return
        ' An empty source returns before Clear, so the current charges are kept.
        If otherCharges.Count = 0 Then Return
        Clear()
        For Each otherCharge In otherCharges
            ' The geometry is cut from this hole's polyline between the source's From and To.
            Dim geometry = _hole.Polyline.CloneSection (otherCharge.From, otherCharge.To)
            Dim charge As Charge = New Charge (geometry, otherCharge.Explosive, otherCharge.Radius) With {.BlastId = otherCharge.BlastId}
            For Each p In otherCharge.primingPoints
                ' Each cloned priming point is then pointed at the new charge.
                Dim clonedPrimingPoint = p.Clone (Nothing)
                clonedPrimingPoint.Charge = charge
                charge.primingPoints.Add (clonedPrimingPoint)
            Next
            ' Charges of length 0.001 or less are skipped.
            If charge.length > 0.001 Then
                Add (charge)
            End If
        Next
    End Sub

    Private Sub primingPoint_ElementPropertyChanged (sender As Object, e As ObservableCollectionWithElementPropertyChanged (Of PrimingPoint).ElementPropertyChangedEventArgs)
        RaiseEvent PrimingPointPropertyChanged (sender, e)
    End Sub

    Private Sub primingPoints_CollectionChanged (sender As Object, e As NotifyCollectionChangedEventArgs)
        RaiseEvent PrimingPointsCollectionChanged (sender, e)
    End Sub

    ''' <summary>
    ''' Undoes addChargeHandler; the two must stay in step.
    ''' </summary>
    Private Sub removeChargeHandler (a As Charge)
        If a Is Nothing Then Return
        a.Hole = Nothing
        RemoveHandler a.primingPoints.ElementPropertyChanged, AddressOf primingPoint_ElementPropertyChanged
        RemoveHandler a.primingPoints.CollectionChanged, AddressOf primingPoints_CollectionChanged
    End Sub

    Private Sub addChargeHandler (a As Charge)
        If a Is Nothing Then Return
        a.Hole = _hole
        AddHandler a.primingPoints.ElementPropertyChanged, AddressOf primingPoint_ElementPropertyChanged
        AddHandler a.primingPoints.CollectionChanged, AddressOf primingPoints_CollectionChanged
    End Sub
End Class
End Namespace
