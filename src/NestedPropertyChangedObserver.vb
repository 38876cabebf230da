Imports System
Imports System.ComponentModel
Imports System.Reflection
Imports System.Collections
Imports System.Collections.Generic

''' <summary>
''' Attaches or detaches one handler across an object graph found by reflection over public
''' instance properties.
''' </summary>
Public Class NestedPropertyChangedObserver

#Region " Public Variables "
    ''' <summary>
    ''' This keep track of the total number of handlers attached.
    ''' </summary>
    Public Shared TotalHandlersAttached As Integer

    Public Shared TotalRootObjectsAttached As Integer

#End Region


#Region " Public Methods "

    ''' <summary>
    ''' Adds a "PropertyChanged" handler to the item and all objects reachable by traversing public properties of that item that implement INotifyPropertyChanged.
    ''' </summary>
    ''' <param name="item">The item.</param>
    ''' <param name="handler">The handler.</param>
    Public Shared Sub AddNestedPropertyChangedHandlers(ByVal item As Object, ByVal handler As PropertyChangedEventHandler)
        ' A root that does not implement INotifyPropertyChanged is ignored entirely, even if
        ' its properties hold notifying objects.
        If item Is Nothing OrElse Not IsNotifiableType(item) Then Return
        NestedPropertyChangedObserver.AddNestedPropertyChangedHandlersInner(item, handler, False)
    End Sub

    ''' <summary>
    ''' Removes a "PropertyChanged" handler from the item and all objects reachable by traversing public properties of that item that implement INotifyPropertyChanged.
    ''' </summary>
    ''' <param name="item">The item.</param>
    ''' <param name="handler">The handler.</param>
    Public Shared Sub RemoveNestedPropertyChangedHandlers(ByVal item As Object, ByVal handler As PropertyChangedEventHandler)
        If item Is Nothing OrElse Not IsNotifiableType(item) Then Return
        ' Same traversal as adding, with removeHandlers set to True.
        NestedPropertyChangedObserver.AddNestedPropertyChangedHandlersInner(item, handler, True)
    End Sub

#End Region


#Region " Private Methods "

    ''' <summary>
    ''' Checks if the object is a notifiable type.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    Private Shared Function IsNotifiableType(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        Dim t As Type = obj.[GetType]()
        Return GetType(INotifyPropertyChanged).IsAssignableFrom(t)
    End Function


    ''' <summary>
    ''' Adds or removes the handler on the object and on the objects nested in it.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    ''' <param name="handler">The handler.</param>
    ''' <param name="removeHandlers">True to remove the handler; false to add it.</param>
    Private Shared Sub AddNestedPropertyChangedHandlersInner(ByVal obj As Object, _
                                                ByVal handler As PropertyChangedEventHandler, ByVal removeHandlers As Boolean)
        AddNestedPropertyChangedHandlersInner(obj, handler, removeHandlers, New HashSet(Of Object)(New Common.EqualityComparers.ObjectReferenceComparer()))
    End Sub

    Private Shared Sub AddNestedPropertyChangedHandlersInner(ByVal obj As Object, _
                                                ByVal handler As PropertyChangedEventHandler, ByVal removeHandlers As Boolean, _
                                                ByVal visited As HashSet(Of Object))
        If obj Is Nothing Then Return
        If Not visited.Add(obj) Then Return
        Dim t As Type = obj.[GetType]()
        If IsNotifiableType(obj) Then

            Dim npc As INotifyPropertyChanged = DirectCast(obj, INotifyPropertyChanged)
            If removeHandlers Then
                RemoveHandler npc.PropertyChanged, handler
            Else
                AddHandler npc.PropertyChanged, handler
            End If
            If removeHandlers Then
                ' Counts each visit, so a root with two notifying child properties adds 3 and
                ' the matching removal subtracts 3.
                NestedPropertyChangedObserver.TotalHandlersAttached -= 1
            Else
                NestedPropertyChangedObserver.TotalHandlersAttached += 1
            End If
        End If

        ' A collection may get the handler itself, but its elements are walked only when it is
        ' reached through a property of a non-collection object.
        If TypeOf obj Is IEnumerable Then Return

        Dim props As PropertyInfo() = t.GetProperties(BindingFlags.Public Or _
                                                      BindingFlags.Instance)

        For Each pInfo As PropertyInfo In props
            ' Every public getter is invoked, so any getter side effects run during traversal.
            Dim value As Object = pInfo.GetValue(obj, BindingFlags.[GetProperty], Nothing, Nothing, Nothing)
            ' String is excluded because it is IEnumerable of Char.
            If Not TypeOf value Is String AndAlso TypeOf value Is IEnumerable Then
                Dim items As IEnumerable = TryCast(value, IEnumerable)
                For Each item As Object In items
                    AddNestedPropertyChangedHandlersInner(item, handler, removeHandlers, visited)
                Next
            End If
            ' Decided by the declared property type, so a property typed Object holding a
            ' notifying value is not followed. A notifying collection passes both checks: its
            ' items are walked above, and the collection itself gets the handler here.
            If GetType(INotifyPropertyChanged).IsAssignableFrom(pInfo.PropertyType) Then
                Dim piChild As PropertyInfo = obj.[GetType]().GetProperty(pInfo.Name)
                Dim valueChild As Object = piChild.GetValue(obj, BindingFlags.[GetProperty], Nothing, Nothing, Nothing)
                AddNestedPropertyChangedHandlersInner(valueChild, handler, removeHandlers, visited)
            End If
        Next
    End Sub
#End Region


End Class
