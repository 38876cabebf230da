Imports System.ComponentModel


Namespace Common.BindingList
    ''' <summary>
    ''' Interface for thaving weakness of .net that the property changed and property changing do not have all the arguments
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface INotifyPropertyChangedNotification
        Inherits INotifyPropertyChanged

        ''' <summary>
        ''' Adds a changing event alongside PropertyChanged, so listeners can react before a
        ''' property's value changes.
        ''' </summary>
        Event PropertyChanging(ByVal sender As Object, ByVal e As CancelPropertyNotificationEventArgs)

    End Interface
End Namespace
