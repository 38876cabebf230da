' Marks a change-notifying object that can clone itself and load another object's state.
Imports System.ComponentModel


Namespace Common.Core.Interfaces

    Public Interface IBindableObject
        Inherits INotifyPropertyChanged

        Function Clone() As IBindableObject

        Sub Load(ByVal item As IBindableObject)

    End Interface

End Namespace
