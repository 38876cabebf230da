' Caches the result of a calculation and recomputes it on the next read of Value after the parent
' raises PropertyChanged for a listed property name. The dirty flag starts set, so the first read
' always calculates. UpdateValue can also be called directly to recompute at once.
Imports System.ComponentModel

Namespace Common
    Public Class LazyValue(Of T)
        Public Delegate Function UpdateMethod() As T
        Private _parent As INotifyPropertyChanged
        Private _dependencies As String()
        Private _calc As UpdateMethod
        Private _value As T
        Private _dirty As Boolean = True

        Public Sub New(parent As INotifyPropertyChanged, dependencies As String(), calc_func As UpdateMethod)
            _calc = calc_func
            _parent = parent
            _dependencies = dependencies
            If _calc Is Nothing Then
                Throw New Exception("calculation function not initialized")
            End If
            If _parent IsNot Nothing Then
                AddHandler _parent.PropertyChanged, AddressOf OnPropertyChanged
            End If

        End Sub

        Public ReadOnly Property Value As T
            Get
                If _dirty Then UpdateValue()
                Return _value
            End Get
        End Property

        Public Sub UpdateValue()
            _value = _calc.Invoke()
            _dirty = False
        End Sub


        Private Sub OnPropertyChanged(a As Object, b As ComponentModel.PropertyChangedEventArgs)
            ' With no dependency list the parent never invalidates the cache, and only UpdateValue
            ' refreshes it. Other names are matched exactly against the list.
            If _dependencies Is Nothing Then
                'not notified
            ElseIf _dependencies.Contains(b.PropertyName) Then
                _dirty = True
            End If
        End Sub
    End Class
End Namespace
