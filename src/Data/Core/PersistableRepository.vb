' Extends the basic repository with a second, separate repository for items that are not
' persisted. Subclasses implement stream Load and Save, and report completion and progress through
' the protected raisers. Lookups by ID try the main store first and fall back to the second one.
' ID listings join both stores. Dirty checks and reverts cover only the main store, while clearing
' empties both.
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Core.Interfaces
Imports System.IO

Namespace Data.Core
    Public MustInherit Class PersistableRepository(Of T As {ICoreEntity, IUnique, IDirty, IModifyUnique, IStreamable, New}) : Inherits BasicRepository(Of T)
        ''' <summary>
        ''' Implemented by subclasses, which can signal progress and completion through the
        ''' protected On methods below.
        ''' </summary>
        Public MustOverride Sub Load(ByVal Stream As Stream)
        Public MustOverride Sub Save(ByVal stream As Stream)
        Public Event LoadCompleted(sender As Object, e As RepositoryEventArgs)
        Public Event SaveCompleted(sender As Object, e As RepositoryEventArgs)
        Public Event ProgressChanged(sender As Object, e As RepositoryProgressChangedEventArgs)
        Protected Sub OnLoadCompleted(sender As Object, e As RepositoryEventArgs)
            RaiseEvent LoadCompleted(sender, e)
        End Sub
        Protected Sub OnSaveCompleted(sender As Object, e As RepositoryEventArgs)
            RaiseEvent SaveCompleted(sender, e)
        End Sub
        Protected Sub OnProgressChanged(sender As Object,
                                        e As RepositoryProgressChangedEventArgs)
            RaiseEvent ProgressChanged(sender, e)
        End Sub

#Region " Members "
        ''' <summary>
        ''' The main store wins when both stores hold the same ID, and Nothing is returned when
        ''' neither has it.
        ''' </summary>
        Public Overrides Function GetItem(index As DisplayProviderIdentification) As T
            Dim item = MyBase.GetItem(index)
            If item IsNot Nothing Then Return item
            item = NonPersistableItems.GetItem(index)
            If item IsNot Nothing Then Return item
            Return Nothing
        End Function
        Public Overrides Function ItemIDs() As IEnumerable(Of DisplayProviderIdentification)
            Dim combined As New List(Of DisplayProviderIdentification)
            ' Duplicates are not removed, so an ID held in both stores appears twice in the
            ' result.
            combined.AddRange(MyBase.ItemIDs)
            '	The fall-back 'NonPersistableItems' may not exist.
            If NonPersistableItems IsNot Nothing AndAlso NonPersistableItems.Items.Count > 0 Then
                combined.AddRange(NonPersistableItems.ItemIDs)
            End If
            Return combined
        End Function
#End Region

#Region " Methods "
        Public ReadOnly Property NonPersistableItems As BasicRepository(Of T)
            Get
                Return _nonPersistableItems
            End Get
        End Property
        Public Function IsDirty() As Boolean
            ' Stops at the first dirty item, and items held in NonPersistableItems are never
            ' examined.
            For Each item As T In Items()
                If item.IsDirty Then Return True
            Next
            Return False
        End Function
        Public Sub RevertItems()
            For Each item As T In Items()
                ' Only dirty items are reverted, and clean ones are left untouched.
                If item.IsDirty Then item.Revert()
            Next
        End Sub
        Public Overrides Sub ClearItems()
            MyBase.ClearItems()
            ' The fallback store is emptied as well, so no ID stays reachable through GetItem
            ' afterwards.
            NonPersistableItems.ClearItems()
        End Sub
#End Region

        Private _nonPersistableItems As BasicRepository(Of T)

        Public Sub New()
            ' Created once here, so the fallback store exists for the repository's whole life.
            _nonPersistableItems = New BasicRepository(Of T)
        End Sub
    End Class
End Namespace
