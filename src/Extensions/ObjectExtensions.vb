#Region " Imports "

#End Region

Namespace Extensions
    ''' <summary>
    ''' Extension forms so any object can call the observer directly; nothing happens unless the
    ''' object implements INotifyPropertyChanged.
    ''' </summary>
    Public Module ObjectExtensions

#Region " Public Methods "

        ''' <summary>
        ''' Adds the nested property changed handlers.
        ''' </summary>
        ''' <param name="item">The item.</param>
        ''' <param name="handler">The handler.</param>
        <System.Runtime.CompilerServices.Extension()> _
        Public Sub AddNestedPropertyChangedHandlers(ByVal item As Object, ByVal handler As System.ComponentModel.PropertyChangedEventHandler)
            NestedPropertyChangedObserver.AddNestedPropertyChangedHandlers(item, handler)
        End Sub

        ''' <summary>
        ''' Removes the nested property changed handlers.
        ''' </summary>
        ''' <param name="item">The item.</param>
        ''' <param name="handler">The handler.</param>
        <System.Runtime.CompilerServices.Extension()> _
        Public Sub RemoveNestedPropertyChangedHandlers(ByVal item As Object, ByVal handler As System.ComponentModel.PropertyChangedEventHandler)
            ' Removal walks the graph as it is at call time, so objects detached since the add
            ' keep the handler.
            NestedPropertyChangedObserver.RemoveNestedPropertyChangedHandlers(item, handler)
        End Sub

#End Region

    End Module
End Namespace
