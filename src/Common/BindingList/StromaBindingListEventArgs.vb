' Event data for the list's removal events, holding the index the item had and the item itself.
' Both are read before the base removal runs.
Imports System.ComponentModel
Namespace Common.BindingList
Public Class StromaBindingListDeletingItemEventArgs
    Inherits System.EventArgs

    Public ReadOnly Property Index() As Integer
    Public ReadOnly Property Item As Object

    Public Sub New(ByVal index As Integer, ByVal item As Object)
        Me.Index = index
        Me.Item = item
    End Sub

End Class
''' <summary>
''' Same shape as the deleting args, raised after the item has left the list.
''' </summary>
Public Class StromaBindingListDeletedItemEventArgs
    Inherits System.EventArgs

    Public ReadOnly Property Index() As Integer
    Public ReadOnly Property Item As Object

    Public Sub New(ByVal index As Integer, ByVal item As Object)
        Me.Index = index
        Me.Item = item
    End Sub

End Class

End Namespace
