' Keeps entities in a dictionary keyed by DisplayProviderIdentification, whose equality and hash
' use only the numeric unique ID, so a key's display name never affects lookup. Add stamps each
' item with the running counter before building its key, so every add takes a fresh ID and raises
' ItemAdded. Remove raises ItemRemoved with the item, and Clear raises it with no item.
' RefreshList rebuilds the dictionary by re-adding every item, which renumbers them from zero and
' refreshes each key's display name.
Imports iRing.Utilities.Strings
Imports ZaltaLor.Common.Core.Interfaces

Namespace Data.Core

    Public Class BasicRepository(Of T As {New, IUnique, IModifyUnique, ICoreEntity})
        Implements IRepository(Of T)

        Protected _Items As Dictionary(Of DisplayProviderIdentification, T)
        ''' <summary>
        ''' Next unique ID to hand out; starts at 0, advanced only by the Add overloads and reset to
        ''' 0 by ClearItems.
        ''' </summary>
        Protected _UniqueIDCounter As Integer

        Public Sub New()
            _Items = New Dictionary(Of DisplayProviderIdentification, T)
        End Sub

        ' Repository-specific events
        Public Event ItemAdded(ByVal sender As Object, ByVal e As RepositoryEventArgs) Implements IRepository(Of T).ItemAdded
        Public Event ItemRemoved(ByVal sender As Object, ByVal e As RepositoryEventArgs) Implements IRepository(Of T).ItemRemoved

        ''' <summary>
        ''' Lookup matches on ID alone, so a key built with the right ID but a stale display name
        ''' still finds the item; a missing ID returns Nothing.
        ''' </summary>
        Public Overridable Function GetItem(ByVal index As DisplayProviderIdentification) As T Implements IDisplayProvider(Of T).GetItem
            If _Items.ContainsKey(index) Then
                Return _Items(index)
            End If

            Return Nothing
        End Function

        Public Overridable Function ItemIDs() As IEnumerable(Of DisplayProviderIdentification) Implements IDisplayProvider(Of T).ItemIDs
            Return _Items.Keys
        End Function

        Public Sub Add(ByVal item As T) Implements IRepository(Of T).Add
            If item Is Nothing Then Return

            ' Get ID from item for the member list (which is used to link list with choice control)
            item.SetUniqueID(_UniqueIDCounter)
            ' The ID is set before the key is built so the key carries the new ID; e.g. with the
            ' counter at 4 the item gets ID 4 and the counter becomes 5.
            _UniqueIDCounter += 1
            Dim indexKey As DisplayProviderIdentification = GetIDFromItem(item)

            _Items(indexKey) = item

            RaiseEvent ItemAdded(Me, New RepositoryEventArgs(item))
        End Sub

        ''' <summary>
        ''' Unlike the single-item Add, this skips an item whose key is already present and raises
        ''' no event for it, though that item has still been restamped and the counter still
        ''' advances.
        ''' </summary>
        Public Sub Add(ByVal items As List(Of T)) Implements IRepository(Of T).Add
            ' A null or empty list returns before the counter is touched.
            If items Is Nothing OrElse items.Count = 0 Then Return

            For Each item As T In items
                item.SetUniqueID(_UniqueIDCounter)
                _UniqueIDCounter += 1
                Dim indexKey As DisplayProviderIdentification = GetIDFromItem(item)

                If Not _Items.ContainsKey(indexKey) Then
                    _Items(indexKey) = item
                    RaiseEvent ItemAdded(Me, New RepositoryEventArgs(item))
                End If
            Next
        End Sub


        Public Sub AddItemWithUniqueName(ByVal item As T)
            ' The ID is renamed before Add so the key's display name is built from the
            ' deduplicated name.
            item.ID = GetUniqueName(item)
            Add(item)
        End Sub


        Public Function GetUniqueName(ByVal item As T) As String
            ' Collects every stored item's ID so StringExtensions.GetUniqueName can compare the
            ' item's ID against them.
            Dim names As List(Of String) = (From d As T In Items() Select d.ID).ToList()
            Return StringExtensions.GetUniqueName(item.ID, names, True, 0, True)
        End Function

        Public Function Items() As IEnumerable(Of T) Implements IRepository(Of T).Items
            Return _Items.Values
        End Function

        Public Sub Remove(ByVal item As T) Implements IRepository(Of T).Remove
            If item Is Nothing Then Return

            ' The key is rebuilt from the item's current UniqueID, so the item must still hold the
            ' ID it was given when added.
            Dim objectID As DisplayProviderIdentification = GetIDFromItem(item)

            ' Does item exist in list?
            If _Items.ContainsKey(objectID) Then
                ' Yes - remove it
                _Items.Remove(objectID)

                ' Fire event
                RaiseEvent ItemRemoved(Me, New RepositoryEventArgs(item))
            End If
        End Sub

        Public Sub Clear() Implements IRepository(Of T).Clear
            ' Empty all items
            _Items.Clear()

            ' Fire event
            RaiseEvent ItemRemoved(Me, New RepositoryEventArgs())
        End Sub

        Public Function GetNewItem() As T Implements IRepository(Of T).GetNewItem
            Dim item As T = New T()
            ' By default - use unique counter as unique ID
            item.SetUniqueID(_UniqueIDCounter)
            Return item
        End Function

        Private Function GetIDFromItem(ByVal item As T) As DisplayProviderIdentification
            If item Is Nothing Then Return Nothing

            ' Id is item's unique ID
            Dim pID As Integer = item.UniqueID
            ' Display name is item's id
            Dim displayName As String = item.ID.ToString()

            Return New DisplayProviderIdentification(pID, displayName)
        End Function


        Public Overridable Sub ClearItems()
            ' Resets the ID sequence to 0 and raises no event, unlike Clear.
            _UniqueIDCounter = 0
            _Items = New Dictionary(Of DisplayProviderIdentification, T)
        End Sub


        Public Sub RefreshList()
            Dim l As Dictionary(Of DisplayProviderIdentification, T).ValueCollection
            ' An empty repository returns early, leaving the counter as it is.
            If _Items.Values.Count = 0 Then Return

            l = _Items.Values

            ' ClearItems assigns a new dictionary instead of emptying the old one, so l still
            ' enumerates the old values while Add fills the new dictionary.
            ClearItems()

            For Each item As T In l
                Add(item)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Key whose identity is the numeric ID alone; for example (3, "a") and (3, "b") compare equal
    ''' and share a hash code.
    ''' </summary>
    Public Class DisplayProviderIdentification
        Implements IEquatable(Of DisplayProviderIdentification)

        Private _ID As Integer
        Private _displayName As String

        Public Sub New(ByVal id As Integer, ByVal displayName As String)
            _ID = id
            _displayName = displayName
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return _ID
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return _displayName
            End Get
        End Property

        Public Overloads Function Equals(ByVal other As DisplayProviderIdentification) As Boolean Implements IEquatable(Of DisplayProviderIdentification).Equals
            If other Is Nothing Then
                Return False
            End If

            Return Me.ID = other.ID
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If
            If Not TypeOf obj Is DisplayProviderIdentification Then
                Return False
            End If
            ' Delegates to the typed overload so both Equals paths compare only the ID.
            Return Equals(DirectCast(obj, DisplayProviderIdentification))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.ID.GetHashCode()
        End Function
    End Class


    ''' <summary>
    ''' Carries the affected item, or Nothing when built with the parameterless constructor, as
    ''' Clear does.
    ''' </summary>
    Public Class RepositoryEventArgs
        Inherits EventArgs

        Property item() As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal item As Object)
            Me.item = item
        End Sub
    End Class


    Public Class RepositoryProgressChangedEventArgs
        Inherits EventArgs
        Public Property UserResult() As Object
        Public Property ProgressPercentage() As Integer
        Public Property StatusMessage() As String

        Public Sub New(ByVal progressPercentage As Integer, ByVal statusMessage As String)
            Me.ProgressPercentage = progressPercentage
            Me.StatusMessage = statusMessage
        End Sub
    End Class

End Namespace
