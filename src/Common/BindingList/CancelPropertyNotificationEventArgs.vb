' Extends property-change event data with a settable Cancel flag for handlers of a changing
' notification.
Imports System.ComponentModel
Namespace Common.BindingList
Public Class CancelPropertyNotificationEventArgs
    Inherits PropertyNotificationEventArgs

    Public Property Cancel As Boolean

    Public Sub New(ByVal propertyName As String)
        MyBase.New(propertyName)
    End Sub

End Class

End Namespace
