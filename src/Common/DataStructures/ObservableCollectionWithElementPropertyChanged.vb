' Extends ObservableCollection so listeners also learn when a property of a contained element
' changes, through ElementPropertyChanged, which carries that element. Any insertion or removal
' that reaches OnCollectionChanged attaches or detaches the element's PropertyChanged handler.
' ClearItems detaches every handler before clearing. AddRange and RemoveObjects set the shared
' _suppressNotification flag so each per-item collection event is swallowed while handlers are
' still kept current, then raise one batch event. Sort rebuilds the list through ClearItems and
' AddRange.
Namespace Common.DataStructures


	''' <summary>
	''' ObservableCollection 扩展类，对 System.Collections.ObjectModel.ObservableCollection 类的扩展
	''' </summary>
	Public Class ObservableCollectionWithElementPropertyChanged(Of T As System.ComponentModel.INotifyPropertyChanged)
		Inherits System.Collections.ObjectModel.ObservableCollection(Of T)

		Public Class ElementPropertyChangedEventArgs
			Inherits System.ComponentModel.PropertyChangedEventArgs
			Private _element As T

			Public Sub New(ByVal propertyName As String, ByVal element As T)
				MyBase.New(propertyName)
				_element = element
			End Sub

			Public ReadOnly Property Element() As T
				Get
					Return _element
				End Get
			End Property
		End Class

		''' <summary>
		''' True only while AddRange or RemoveObjects loop; OnCollectionChanged then skips the base
		''' event but still updates handlers.
		''' </summary>
		Private _suppressNotification As Boolean

		Public Sub New()
			MyBase.New()
		End Sub
		Public Sub New(ByVal items As IEnumerable(Of T))
			MyBase.New(items)
			' The base constructor copies the items without calling OnCollectionChanged, so
			' handlers are attached here; items is enumerated twice.
			For Each item As T In items
				AddHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf item_PropertyChanged)
			Next
		End Sub
		Public Sub New(ByVal list As List(Of T))
			Me.New(DirectCast(list, IEnumerable(Of T)))
		End Sub


		''' <summary>
		''' 清空所有
		''' </summary>
		Protected Overrides Sub ClearItems()
			For Each item As T In Me.Items
				' A new delegate still removes the earlier one because delegates with the same
				' target and method compare equal. Detaching must happen here because the base
				' Reset event carries no OldItems.
				RemoveHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf item_PropertyChanged)
			Next

			' Raised before the base clear so listeners can still read the items.
			RaiseEvent NotifyCollectionAboutToBeReset(Me, New System.EventArgs())

			MyBase.ClearItems()
		End Sub

		''' <summary>
		''' 集合状态已更改时，系统调用 CollectionChanged 事件
		''' </summary>
		Protected Overrides Sub OnCollectionChanged(ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
			Dim shouldRaiseEvent As Boolean = Not _suppressNotification
			If shouldRaiseEvent Then
				MyBase.OnCollectionChanged(e)
			End If

			' Runs whether or not the event was suppressed, so subscriptions follow the contents;
			' an element present twice is subscribed twice and reports each change twice.
			If e.OldItems IsNot Nothing Then
				For Each item As System.ComponentModel.INotifyPropertyChanged In e.OldItems
					If item IsNot Nothing Then
						RemoveHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf item_PropertyChanged)
					End If
				Next
			End If

			If e.NewItems IsNot Nothing Then
				For Each item As System.ComponentModel.INotifyPropertyChanged In e.NewItems
					If item IsNot Nothing Then
						AddHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf item_PropertyChanged)
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' 添加范围集合中的对象。
		''' </summary>
		''' <param name="range">添加到集合的集合对象</param>
		Public Sub AddRange(ByVal range As IList(Of T))
			_suppressNotification = True

			For Each item As T In range
				Me.Add(item)
			Next
			_suppressNotification = False


			Dim arg As New System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Add, range.ToArray())
			' Calls the base directly, so the override does not attach handlers again to items
			' that Add already subscribed.
			MyBase.OnCollectionChanged(arg)
		End Sub

		''' <summary>
		''' 将对象添加到末尾处
		''' </summary>
		Public Overridable Overloads Sub Add(ByVal item As T)
			MyBase.Add(item)
		End Sub

		''' <summary>
		''' 删除集合
		''' </summary>
		''' <param name="range">删除集合的集合对象</param>
		Public Sub RemoveObjects(ByVal range As IList(Of T))
			_suppressNotification = True
			For Each item As T In range
				MyBase.Remove(item)
			Next
			_suppressNotification = False


			Dim arg As New System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Remove, range.ToArray())
			MyBase.OnCollectionChanged(arg)
		End Sub

		''' <summary>
		''' 排序集合
		''' </summary>
		''' <param name="comparer">对元素进行比交较的接口</param>
		Public Sub Sort(ByVal comparer As IComparer(Of T))
			Dim allItems As New List(Of T)(Me)

			allItems.Sort(comparer)

			' Listeners see the about-to-be-reset and Reset events, then a single Add; for example
			' [3,1,2] arrives as one Add of [1,2,3].
			ClearItems()

			AddRange(allItems)
		End Sub

		''' <summary>
		''' 从 指定的 Predicate(Of T) 定义的条件中，删除集合中的所有元素
		''' </summary>
		''' <param name="match">定义要移除的元素的条件的 Predicate(Of T) 委托。</param>
		Public Sub RemoveAll(ByVal match As Predicate(Of T))
			' Filters a snapshot copy because Remove changes the collection being enumerated; each
			' removal raises its own event.
			For Each item As T In New List(Of T)(Me).Where(Function(s) match(s))
				Remove(item)
			Next
		End Sub

		''' <summary>
		''' 属性已更改时系统调用 PropertyChanged 事件。
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(ByVal e As System.ComponentModel.PropertyChangedEventArgs)
			MyBase.OnPropertyChanged(e)
			' Subscribers to the base notification and to this class's public PropertyChanged both
			' receive the change.
			RaiseEvent PropertyChanged(Me, e)
		End Sub

		Protected Overloads Sub OnPropertyChanged(ByVal propertyName As String)
			OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs(propertyName))
		End Sub

		''' <summary>
		''' 集合中的某个元素的属性已被更改
		''' </summary>
		Protected Overridable Sub OnElementPropertyChanged(ByVal e As ElementPropertyChangedEventArgs)
			' Ignores changes from an element no longer in the collection; Contains scans the list
			' by equality.
			If Not Me.Contains(e.Element) Then
				Return
			End If
			RaiseEvent ElementPropertyChanged(Me, e)
		End Sub

		Private Sub item_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
			' Senders that are not of type T are ignored.
			If Not TypeOf sender Is T Then
				Return
			End If
			Dim changedElement As T = DirectCast(sender, T)
			Dim arg As New ElementPropertyChangedEventArgs(e.PropertyName, changedElement)

			OnElementPropertyChanged(arg)
		End Sub

		Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
		Public Event ElementPropertyChanged As ElementPropertyChangedEventHandler
		Public Event NotifyCollectionAboutToBeReset As NotifyCollectionAboutToBeResetEventHandler

		Public Delegate Sub NotifyCollectionAboutToBeResetEventHandler(ByVal sender As Object, ByVal e As EventArgs)
		Public Delegate Sub ElementPropertyChangedEventHandler(ByVal sender As Object, ByVal e As ElementPropertyChangedEventArgs)
	End Class
End Namespace
