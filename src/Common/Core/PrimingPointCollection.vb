' A collection of priming points for one charge. It keeps each point's Charge back-reference in
' step with membership: points get the owning charge when added and lose it when removed or
' cleared. Add inserts a point at a position found from relativePosition. AddWithoutOrdering skips
' that search, and ReOrder can sort the points afterwards.
Imports ZaltaLor.Common.DataStructures

Namespace Common.Core
Public Class PrimingPointCollection
    Inherits ObservableCollectionWithElementPropertyChanged(Of PrimingPoint)

    ''' <summary>
    ''' Owning charge, assigned to every point that enters the collection.
    ''' </summary>
    Private m_charge As Charge

    Public Sub New(charge As Charge)
        m_charge = charge
    End Sub

#Region "Transactions"
    ''' <summary>
    ''' Reset events carry no OldItems, which is why ClearItems detaches points itself.
    ''' </summary>
    Protected Overrides Sub OnCollectionChanged(e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        'NOTES: See Series.vb
        If e.OldItems IsNot Nothing Then
            For Each pp As PrimingPoint In e.OldItems
                pp.Charge = Nothing
            Next
        End If

        If e.NewItems IsNot Nothing Then
            For Each pp As PrimingPoint In e.NewItems
                pp.Charge = m_charge
            Next
        End If

        MyBase.OnCollectionChanged(e)
    End Sub
#End Region

    ''' <summary>
    ''' Detaches every point before the base clears the list, since the resulting event lists no old
    ''' items.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        For Each pp As PrimingPoint In Me
            pp.Charge = Nothing
        Next
        MyBase.ClearItems()
    End Sub

    Public Overrides Sub Add(pp As PrimingPoint)

        ' Points that are null or have no position are silently ignored.
        If pp Is Nothing OrElse Double.IsNaN(pp.relativePosition) Then Return
        If Me.Count = 0 Then
            'elements are ordered, so we can simply add
            MyBase.Add(pp)
            Return
        End If

        Dim positions_viols = From existing_pp As PrimingPoint In Me
                              Where existing_pp.relativePosition < pp.relativePosition
        'NOTES: Can I reasonably assume that it is already ordered?
        Dim pos As New List(Of PrimingPoint)(positions_viols)
        pos.Sort(New PrimingPointPositionComparer())
        ' Example: existing positions 5, 3, 1 and a new 2 gives pos = {1}, so 2 is inserted just
        ' before 1. A new 0.5 matches nothing and is appended at Count.
        Dim index As Integer = If(Not pos.Any(), Me.Count, Me.IndexOf(pos.Last()))

        MyBase.InsertItem(index, pp)
    End Sub

    ''' <summary>
    ''' Skips the null/NaN check and the position search of Add; call ReOrder afterwards if order
    ''' matters.
    ''' </summary>
    Public Sub AddWithoutOrdering(pp As PrimingPoint)
        MyBase.Add(pp)
    End Sub

    Public Sub ReOrder()
        Dim cache = Me.ToList()
        cache.Sort(New PrimingPointPositionComparer())
        ' Walks from the last slot down, moving each sorted point into place; points no longer in
        ' the collection are skipped.
        For i As Integer = cache.Count - 1 To 0 Step -1
            Dim pp = cache(i)
            If Not Me.Contains(pp) Then Continue For
            Dim index As Integer = Me.IndexOf(pp)
            If index = i Then Continue For
            Me.Move(index, i)
        Next
    End Sub

End Class
End Namespace
