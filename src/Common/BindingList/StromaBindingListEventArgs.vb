Imports System.ComponentModel
Namespace Common.BindingList
Public Class StromaBindingListDeletingItemEventArgs
    Inherits System.EventArgs

    ''' <summary>
    ''' Position before removal.
    ''' </summary>
    Public ReadOnly Property Index() As Integer
    Public ReadOnly Property Item As Object

End Class
Public Class StromaBindingListDeletedItemEventArgs
    Inherits System.EventArgs

    Public ReadOnly Property Index() As Integer
    ''' <summary>
    ''' The removed item; Nothing if the index was negative.
    ''' </summary>
    Public ReadOnly Property Item As Object

End Class

End Namespace
