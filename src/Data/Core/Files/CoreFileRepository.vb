Imports ZaltaLor.Common.Core.Interfaces

Namespace Data.Core.Files
    Partial Public Class CoreFileRepository(Of T As {New, ICoreEntity, IUnique, IDirty, IModifyUnique, IStreamable})
        Inherits PersistableRepository(Of T)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the items from the stream as Load does.
        ''' </summary>
        Public Sub New(ByVal stream As System.IO.Stream)
            Load(stream)
        End Sub

        ''' <summary>
        ''' Expects the layout Save writes: an Int32 count, then that many items, each reading
        ''' itself from the stream.
        ''' </summary>
        Public Overrides Sub Load(ByVal stream As System.IO.Stream)
            Dim total As Integer

            For stage As Integer = 0 To 2
                Select Case stage
                    Case 0 ' Read total number of items
                        If stream Is Nothing Then Throw New ArgumentNullException("stream")
                        ' The reader is not disposed, because disposing it would close the stream
                        ' that the items read from next.
                        Dim br As New System.IO.BinaryReader(stream)
                        total = br.ReadInt32()

                    Case 1 ' Now add all the items
                        ' Existing items are dropped first, so an empty file leaves none.
                        ClearItems()
                        If total > 0 Then
                            For count As Integer = 0 To total - 1
                                Dim item As New T
                                item.Read(stream)
                                item.Reset()
                                ' Keeps a loaded number when it is not below the counter,
                                ' otherwise takes the counter. With the counter at 0, items
                                ' numbered 5 then 3 end up as 5 and 6, and the counter ends at 7.
                                If item.UniqueID >= _UniqueIDCounter Then
                                    'note: make sure new _UniqueIDCounter is set. This is needed cos if objects are added to 
                                    'ObjectStore before the data has been loaded then new _UniqueIDCounter will already be set
                                    _UniqueIDCounter = item.UniqueID
                                Else
                                    'reset uniqueID to that of the ObjectStore
                                    item.SetUniqueID(_UniqueIDCounter)
                                End If
                                Add(item)
                                ' Notify any observers
                                OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(CDbl(count + 1) / CDbl(total), String.Format("Read ID from file: {0}", item.ID)))
                            Next
                        End If

                    Case 2 ' Fire event

                        ' Notify any observers
                        OnLoadCompleted(Me, New RepositoryEventArgs())
                End Select
            Next

        End Sub


        ''' <summary>
        ''' Items are written from the last dictionary index to the first, so they go out in reverse
        ''' order.
        ''' </summary>
        Public Overrides Sub Save(ByVal stream As System.IO.Stream)
            For stage As Integer = 0 To 1
                Select Case stage
                    Case 0
                        If stream Is Nothing Then Throw New ArgumentNullException("stream")
                        Dim bw As New System.IO.BinaryWriter(stream)
                        Dim total As Integer = Items().Count
                        bw.Write(total) ' Total number of items.
                        If total > 0 Then
                            ' ElementAt by index is used instead of For Each so entries can be
                            ' removed and re-added inside the loop without breaking an enumerator.
                            Dim lastIndex As Integer = _Items.Count - 1
                            Dim index As Integer = lastIndex

                            Do While index >= 0
                                Dim l As KeyValuePair(Of DisplayProviderIdentification, T)
                                ' Get item in list
                                l = _Items.ElementAt(index)
                                ' Save item
                                Dim item As T = l.Value
                                item.Write(stream, 1000)
                                item = l.Value
                                item.Reset() ' Reset any updated flags on object

                                ' Update observers
                                Dim progress As Double = (lastIndex - index) / total
                                ' The division is floating point: with 4 items, progress runs 0,
                                ' 0.25, 0.5, 0.75 as they are written.
                                item = l.Value
                                OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(progress, String.Format("Saving Item: {0}", item.ID)))

                                Dim i As New KeyValuePair(Of DisplayProviderIdentification, T)(New DisplayProviderIdentification(l.Value.UniqueID, l.Value.ID), l.Value)

                                ' nameChange is True when the names match, so the key is swapped
                                ' only when the stored display name differs from the item's
                                ' current ID. Because keys compare on number alone, this only
                                ' refreshes the name held in the key.
                                Dim nameChange As Boolean = String.Equals(i.Key.DisplayName, l.Key.DisplayName)
                                If Not nameChange Then
                                    'only want to change dictionary key if name has changed i.e. key changes 
                                    _Items.Remove(l.Key)
                                    _Items.Add(i.Key, i.Value)
                                End If

                                index -= 1
                            Loop
                        End If

                    Case 1 ' Fire event
                        ' Notify any observers
                        OnSaveCompleted(Me, New RepositoryEventArgs())
                End Select
            Next
        End Sub
    End Class

End Namespace
