Imports System.ComponentModel
Namespace Common.BindingList
Public Class CancelPropertyNotificationEventArgs
    Inherits PropertyNotificationEventArgs

    ''' <summary>
    ''' ItemChanging handlers get the item's own instance of this.
    ''' </summary>
    Public Property Cancel As Boolean

End Class

End Namespace
