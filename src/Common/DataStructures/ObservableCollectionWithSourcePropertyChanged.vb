Namespace Common.DataStructures

    ''' <summary>
    ''' This expands the ObservableCollection to erfmit firing events including the property name on a certain change like this:
    ''' In XAML: ShapeSections[0].EndFace.Shape[0].Coordinate.X
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    Public Class ObservableCollectionWithSourcePropertyChanged(Of T As ComponentModel.INotifyPropertyChanged)
        Inherits ObjectModel.ObservableCollection(Of T)

        Private _suppressCollectionChanged As Boolean

        ''' <summary>
        ''' This is used if a property of one of the items within this collection changes.
        ''' </summary>
        ''' <param name="sender">Item, which property changed</param>
        ''' <param name="e">Information about Item and property, which changed</param>
        ''' <remarks></remarks>
        Public Event PropertyChanged(sender As ObservableCollectionWithSourcePropertyChanged(Of T), e As ComponentModel.PropertyChangedEventArgs)
        ''' <summary>
        ''' This is used if a event is fired by one of the items just for triggering a change on "Collection" property, which is not a Property in the true meaning
        ''' E.G.: "X" and "Y" of "Coordinate" property are changed
        ''' </summary>
        ''' <param name="sender">Item, which property changed</param>
        ''' <param name="e">Information about Item and new event</param>
        ''' <remarks></remarks>
        Public Event ElementPropertyChanged(sender As ObservableCollectionWithSourcePropertyChanged(Of T), e As ElementPropertyChangedEventArgs)

        Public Sub New()

        End Sub
        Public Sub New(items As IEnumerable(Of T))
            MyBase.New(items)
            ' The base constructor copies the items without raising CollectionChanged, so handlers
            ' are attached here.
            For Each item As T In items
                AddHandler item.PropertyChanged, AddressOf Child_PropertyChanged
            Next
        End Sub

        Public Sub New(list As List(Of T))
            ' The cast selects the IEnumerable overload; without it this constructor would call
            ' itself.
            Me.New(DirectCast(list, IEnumerable(Of T)))

        End Sub

        Protected Overrides Sub ClearItems()
            ' Handlers are detached here because the Reset event raised by the base Clear carries
            ' no OldItems, so the override below cannot detach them.
            For Each item As T In Me.Items

                RemoveHandler item.PropertyChanged, AddressOf Child_PropertyChanged

            Next
            ' Raised before the base clear so subscribers can still read the items that are about
            ' to go.
            RaiseEvent NotifyCollectionAboutToBeReset(Me, New EventArgs)
            MyBase.ClearItems()
        End Sub

        Protected Overrides Sub OnCollectionChanged(e As Specialized.NotifyCollectionChangedEventArgs)
            ' While this setting is true, nothing is raised and no handlers are attached or
            ' removed, so items added or removed in that time keep their previous wiring.
            If iRing.Settings.Product.FireEventsAtModelImport Then Return
            ' Suppression only stops raising the event; handler wiring below still runs for each
            ' item added by AddRange.
            If _suppressCollectionChanged = False Then
                MyBase.OnCollectionChanged(e)
            End If
            If Not e.OldItems Is Nothing Then
                For Each item As ComponentModel.INotifyPropertyChanged In e.OldItems
                    Dim ok As Boolean = item IsNot Nothing
                    If ok Then
                        RemoveHandler item.PropertyChanged, AddressOf Child_PropertyChanged
                    End If
                Next
            End If
            Dim newItemsNotNothing As Boolean = e.NewItems IsNot Nothing
            If newItemsNotNothing Then
                For Each item As ComponentModel.INotifyPropertyChanged In e.NewItems
                    Dim ok As Boolean = item IsNot Nothing
                    If ok Then
                        AddHandler item.PropertyChanged, AddressOf Child_PropertyChanged
                    End If
                Next
            End If
        End Sub

        Public Sub AddRange(range As IList(Of T))
            _suppressCollectionChanged = True
            For Each item As T In range
                MyBase.Add(item)
            Next
            _suppressCollectionChanged = False
            ' One Add event carries all items, e.g. a range of 3 gives one notification with 3
            ' NewItems instead of 3 notifications.
            Dim arg = New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Add, range.ToArray())
            ' This calls the base directly, bypassing the override, so the items already wired
            ' during the loop are not given a second handler.
            MyBase.OnCollectionChanged(arg)
        End Sub

        Public Sub Sort(comparer As IComparer(Of T))
            Dim ll = Me.ToList
            ll.Sort(comparer)
            ' Subscribers see a Reset followed by a single Add, not a Move; the list was copied
            ' before clearing.
            Me.ClearItems()
            Me.AddRange(ll)
        End Sub

        Public Sub RemoveAll(match As Predicate(Of T))
            ' The copy lets items be removed while iterating, and each removal raises its own
            ' Remove event and detaches its handler.
            For Each item As T In Me.ToList.Where(Function(s) match(s))
                MyBase.Remove(item)
            Next
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As ComponentModel.PropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            RaiseEvent PropertyChanged(Me, e)
        End Sub

        Protected Overloads Sub OnPropertyChanged(propertyName As String)
            Me.OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        Protected Overridable Sub OnElementPropertyChanged(e As ElementPropertyChangedEventArgs)
            ' Reports from items no longer in this collection are dropped.
            If Me.Contains(e.Element) = False Then Exit Sub 'Security check!
            RaiseEvent ElementPropertyChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Gets the event from where the child collection is connected from the parent. Due to nested connection (collection contains collection), recursive search is implemented. In any way, the top most collection changed
        ''' event will be retrieved. See XAML exemption in class descriotion
        ''' </summary>
        ''' <param name="source_event"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetSourceCollectionChangedEvent(source_event As Object) As Specialized.NotifyCollectionChangedEventArgs

            Dim ret As Specialized.NotifyCollectionChangedEventArgs
            Dim col = TryCast(source_event, Specialized.NotifyCollectionChangedEventArgs)
            Dim prop_col = TryCast(source_event, ElementPropertyChangedEventArgs) 'XAML thing

            If Not col Is Nothing Then
                ret = col
            ElseIf Not prop_col Is Nothing Then
                ' The Source chain is followed until a collection change is found; any other end
                ' returns Nothing.
                ret = GetSourceCollectionChangedEvent(prop_col.Source)
            Else
                Return Nothing
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Gets the event from where the child item is connected from the parent. Due to nested connection (collection contains collection), recursive search is implemented. In any way, the top most property changed
        ''' event will be retrieved. See XAML exemption in class descriotion
        ''' </summary>
        ''' <param name="source_event"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetSourceElementPropertyChangedEvent(source_event As Object) As ElementPropertyChangedEventArgs
            Dim tmp = TryCast(source_event, ElementPropertyChangedEventArgs)  'non-XAML
            If Not tmp Is Nothing Then
                Dim prop_col = TryCast(tmp.Source, ElementPropertyChangedEventArgs) 'XAML thing
                Dim prop = TryCast(tmp.Source, ComponentModel.PropertyChangedEventArgs) 'XAML thing
                ' ElementPropertyChangedEventArgs also derives from PropertyChangedEventArgs, so
                ' prop is set for nested args too; only a Source that is a plain property change
                ' ends the search.
                If Not prop Is Nothing AndAlso prop_col Is Nothing Then
                    Return tmp
                ElseIf Not prop_col Is Nothing Then
                    Return GetSourceElementPropertyChangedEvent(prop_col)
                End If
            End If

            Return Nothing
        End Function


        ''' <summary>
        ''' If a change occurs to a child, the parent items are advised with the adqeqate event
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub Child_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            Dim isT = GetType(T).IsAssignableFrom(sender.GetType)
            If Not isT Then Exit Sub
            Dim senderT = DirectCast(sender, T)
            ' The original args are kept as Source so nested changes can be traced back.
            Dim eleprArg = New ElementPropertyChangedEventArgs(e.PropertyName, senderT, e)
            Me.OnElementPropertyChanged(eleprArg)
        End Sub


        Public Class ElementPropertyChangedEventArgs
            Inherits ComponentModel.PropertyChangedEventArgs

            Public Sub New(propertyName As String, element As T, Optional source As Object = Nothing)
                MyBase.New(propertyName)
                Me.Element = element
                Me.Source = source
            End Sub
            Public ReadOnly Property Element As T
            Public ReadOnly Property Source As Object

        End Class

        Public Event NotifyCollectionAboutToBeReset(sender As ObservableCollectionWithSourcePropertyChanged(Of T), e As EventArgs)

    End Class
End Namespace
