' Keeps each SlotDeck's Slot reference in step with membership: added decks point at the owning
' slot, removed ones at Nothing.
Imports System.Collections.Specialized

Namespace Common.Core
Public Class SlotDeckCollection
    Inherits ZaltaLor.Common.DataStructures.ObservableCollectionWithElementPropertyChanged(Of SlotDeck)

    Private m_slot As Slot

    Public Sub New(ByVal slot As Slot)
        m_slot = slot
    End Sub

    Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        ' Detaching old items first means a deck replaced by itself still points at the slot
        ' afterwards.
        If e.OldItems IsNot Nothing Then
            For Each oldSlotDeck As SlotDeck In e.OldItems
                oldSlotDeck.Slot = Nothing
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each newSlotDeck As SlotDeck In e.NewItems
                newSlotDeck.Slot = m_slot
            Next
        End If
        MyBase.OnCollectionChanged(e)
    End Sub

    ''' <summary>
    ''' Clearing is handled separately since a reset notification lists no old items to detach.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        For Each slotDeck In Me
            slotDeck.Slot = Nothing
        Next
        MyBase.ClearItems()
    End Sub

End Class
End Namespace
