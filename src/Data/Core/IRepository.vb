Imports ZaltaLor.Data.Core
Imports ZaltaLor.Common.Core.Interfaces


Namespace Data.Core
    ''' <summary>
    ''' Store of core entities that also serves them for display, because it inherits the identifier
    ''' lookup of IDisplayProvider.
    ''' </summary>
    Public Interface IRepository(Of T As ICoreEntity)
        Inherits IDisplayProvider(Of T)

        Event ItemAdded(ByVal sender As Object, ByVal e As RepositoryEventArgs)

        Event ItemRemoved(ByVal sender As Object, ByVal e As RepositoryEventArgs)

        ''' <summary>
        ''' Adds an item to the repository
        ''' </summary>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Sub Add(ByVal item As T)

        ''' <summary>
        ''' Adds a list of items to the database
        ''' </summary>
        ''' <param name="items"></param>
        ''' <remarks></remarks>
        Sub Add(ByVal items As List(Of T))

        ''' <summary>
        ''' Removes an item from the repository, remove them from the database.
        ''' </summary>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Sub Remove(ByVal item As T)

        ''' <summary>
        ''' Clears an item from the database, as well as the collection. e.g. Item, List(Of Item), Dictionary(TKey, Item)
        ''' </summary>
        ''' <remarks></remarks>
        Sub Clear()

        ''' <summary>
        ''' Returns a collection of items available in the repository
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function Items() As IEnumerable(Of T)

        ''' <summary>
        ''' Returns a new item which is a child of the Generic type specified
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function GetNewItem() As T
    End Interface
End Namespace
