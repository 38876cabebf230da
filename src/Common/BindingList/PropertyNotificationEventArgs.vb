' Property-change event data that also exposes old and new values and the changed item; the
' binding list writes the event's sender into Item before passing these args on.
Imports System.ComponentModel
Namespace Common.BindingList

Public Class PropertyNotificationEventArgs
    Inherits System.ComponentModel.PropertyChangedEventArgs

    Public ReadOnly Property NewValue() As Object
    Public ReadOnly Property OldValue() As Object
    Private mItem As Object
    Public Overloads Property Item As Object
        Get
            Return mItem
        End Get
        Set(value As Object)
            ' Assigning the reference already held changes nothing.
            If mItem Is value Then Exit Property
            mItem = value
        End Set
    End Property

    Public Sub New(ByVal propertyName As String)
        MyBase.New(propertyName)
    End Sub

End Class

End Namespace
