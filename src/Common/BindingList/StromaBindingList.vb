' Extends the framework's BindingList to raise events around each single-item removal and to relay
' property notifications from the items it holds. An item implementing
' INotifyPropertyChangedNotification gets both handlers when inserted and loses them when removed
' or cleared. That keeps the list listening only to its current items. Changing notifications are
' relayed with the item as sender. Changed notifications are relayed with the list as sender and
' the item stored in the args.
Imports System.ComponentModel

Namespace Common.BindingList
Public Class StromaBindingList(Of T)
    Inherits System.ComponentModel.BindingList(Of T)

    Public Event DeletingItem(sender As Object, e As StromaBindingListDeletingItemEventArgs)
    Public Event ItemDeleted(sender As Object, e As StromaBindingListDeletedItemEventArgs)
    Public Event ItemChanging(sender As Object, e As CancelPropertyNotificationEventArgs)
    Public Event ItemChanged(sender As Object, e As PropertyNotificationEventArgs)

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As Object
        If index >= 0 Then item = Me(index)
        ' DeletingItem fires while the item is still in the list, before the base removal and its
        ' ListChanged notification.
        RaiseEvent DeletingItem(Me, New StromaBindingListDeletingItemEventArgs(index, item))
        MyBase.RemoveItem(index)
        ' Detaching after removal stops the removed item's later changes from reaching
        ' ItemChanging or ItemChanged.
        DetachItem(item)
        RaiseEvent ItemDeleted(Me, New StromaBindingListDeletedItemEventArgs(index, item))
    End Sub

    Protected Overrides Sub ClearItems()
        ' Clear does not go through RemoveItem, so the handlers are detached here.
        For Each item As T In Me
            DetachItem(item)
        Next
        MyBase.ClearItems()
    End Sub

    Private Sub DetachItem(ByVal item As Object)
        Dim imp = TryCast(item, INotifyPropertyChangedNotification)
        If imp IsNot Nothing Then
            RemoveHandler imp.PropertyChanging, AddressOf NotificationItem_Changing
            RemoveHandler imp.PropertyChanged, AddressOf NotificationItem_Changed
        End If
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        MyBase.InsertItem(index, item)
        ' Items that don't implement the interface are stored but never watched.
        Dim imp = TryCast(item, INotifyPropertyChangedNotification)
        If imp IsNot Nothing Then
            AddHandler imp.PropertyChanging, AddressOf NotificationItem_Changing
            AddHandler imp.PropertyChanged, AddressOf NotificationItem_Changed
        End If
    End Sub

    Protected Sub NotificationItem_Changing(sender As Object, ByVal e As CancelPropertyNotificationEventArgs)
        RaiseEvent ItemChanging(sender, e)
    End Sub

    Protected Sub NotificationItem_Changed(sender As Object, ByVal e As PropertyChangedEventArgs)
        Dim p = TryCast(e, PropertyNotificationEventArgs)
        ' Plain PropertyChangedEventArgs have no Item slot, so such notifications are not relayed.
        If p Is Nothing Then Exit Sub
        ' The list replaces the item as sender, so the item is kept in the args for listeners to
        ' find.
        p.Item = sender
        RaiseEvent ItemChanged(Me, p)
    End Sub

End Class

End Namespace
