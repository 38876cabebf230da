Imports System.ComponentModel

Namespace Common.DataStructures

    Public Class ExtendedBindingList(Of T)
        Inherits BindingList(Of T)

        ''' <summary>
        ''' The same list handed to the base class; kept so AddRange can grow its Capacity directly.
        ''' </summary>
        Private ReadOnly basisList As List(Of T)

        Public Sub New(ByVal list As List(Of T))
            MyBase.New(list)
            Me.basisList = list
        End Sub

        ''' <summary>
        ''' ItemAdded and ItemRemoved fire for every item, even while RaiseListChangedEvents is off
        ''' during a bulk add or remove.
        ''' </summary>
        Public Event ItemRemoved(sender As Object, e As ExtendedBindingList(Of T).ItemEventArgs)
        Public Event ItemAdded(sender As Object, e As ExtendedBindingList(Of T).ItemEventArgs)

        'Raise Add/Remove events when the item is added or removed from this BindingList
        Protected Overrides Sub RemoveItem(index As Integer)
            ' Read the item first, since after removal the index points at the next item or past
            ' the end.
            Dim item = Me(index)
            MyBase.RemoveItem(index)

            RaiseEvent ItemRemoved(Me, New ItemEventArgs(item))
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)

            RaiseEvent ItemAdded(Me, New ItemEventArgs(item))
        End Sub

        Public Sub AddRange(ByVal vals As IEnumerable(Of T))
            ' Both range methods do nothing unless EngineeringMode.GetValue is True.
            If EngineeringMode.GetValue = False Then Exit Sub
            If vals Is Nothing Then Exit Sub
            ' vals is enumerated more than once (Count, then First or the loop), so it must yield
            ' the same items each time. An empty sequence adds nothing but still resets bindings.
            If vals.Count = 1 Then
                Me.Add(vals.First)
            Else
                ' Increase Capacity by the number of items being added,
                ' so we don't keep reallocating and copying items.
                Dim newCapacity = Me.Count + vals.Count
                If newCapacity > Me.basisList.Capacity Then
                    Me.basisList.Capacity = newCapacity
                End If
                Dim origNotifyMode = Me.RaiseListChangedEvents
                Try
                    ' Temporarily prevent a ListChanged event from being sent for every
                    ' item that is added
                    Me.RaiseListChangedEvents = False
                    For Each val As T In vals
                        Me.Add(val)
                    Next
                Finally
                    ' Need to restore the original mode, even if there is an exception.
                    Me.RaiseListChangedEvents = origNotifyMode
                    ' One reset replaces the per-item ListChanged events; none is sent if
                    ' notifications were already off.
                    If Me.RaiseListChangedEvents Then
                        Me.ResetBindings()
                    End If
                End Try
            End If
        End Sub

        Public Sub RemoveRange(ByVal vals As IEnumerable(Of T))
            If EngineeringMode.GetValue = False Then Exit Sub
            If vals Is Nothing Then Exit Sub
            If vals.Count = 1 Then
                Me.Remove(vals.First)
            Else
                Dim origNotifyMode = Me.RaiseListChangedEvents
                Try
                    ' Temporarily prevent a ListChanged event from being sent for every
                    ' item that is removed
                    Me.RaiseListChangedEvents = False
                    For Each val As T In vals
                        ' Remove drops only the first equal item and ignores values not in the
                        ' list, so each duplicate in vals removes one entry.
                        Me.Remove(val)
                    Next
                Finally
                    ' Need to restore the original mode, even if there is an exception.
                    Me.RaiseListChangedEvents = origNotifyMode
                    If Me.RaiseListChangedEvents Then
                        Me.ResetBindings()
                    End If
                End Try
            End If
        End Sub

        'https://stackoverflow.com/questions/18736266/can-someone-confirm-why-list-itemremovedevent-typearguments-are-empty-when-event
        Public Class ItemEventArgs
            Inherits EventArgs
            Private _item As T
            Public ReadOnly Property Item As T
                Get
                    Return _item
                End Get
            End Property
            Public Sub New(item As T)
                _item = item
            End Sub
        End Class

        Public Class ItemsEventArgs
            Inherits EventArgs
            Private _items As List(Of T)
            Public ReadOnly Property Items As List(Of T)
                Get
                    Return _items
                End Get
            End Property
            Public Sub New(items As List(Of T))
                _items = items
            End Sub
        End Class

    End Class
End Namespace
