Imports System.ComponentModel

Namespace Extensions
<LicenseProvider(GetType(j.gg))>
Public Module IListExtensions
    ''' <summary>
    ''' Indicates whether the supplied list contains the indices. 
    ''' </summary>
    ''' <param name="list"></param>
    ''' <param name="indices"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function isValid(ByVal list As IList, ParamArray indices() As Integer) As Boolean
        Dim idx As Integer
        ' A null or empty list, or no indices at all, counts as invalid, so a call with no indices
        ' returns False rather than True.
        If list Is Nothing OrElse list.Count = 0 OrElse indices Is Nothing OrElse indices.Count = 0 Then Return False
        For idx = 0 To indices.Length - 1
            ' Each index must lie in 0 to Count - 1, and the first one outside ends the check.
            ' With Count 3, the values 0, 1 and 2 pass, while -1 and 3 fail.
            If indices(idx) < 0 OrElse indices(idx) >= list.Count Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Indicates if th supplied indices exist in the list as a valid range.
    ''' Checks if both indices exists in the collectionn and if the start index is
    ''' smaller then the end index
    ''' </summary>
    ''' <param name="list"></param>
    ''' <param name="start_index"></param>
    ''' <param name="end_index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function isValidIndexRange(ByVal list As IList, ByVal start_index As Integer, ByVal end_index As Integer) As Boolean
        If list Is Nothing OrElse list.Count = 0 Then Return False
        ' Equal indices pass, so a one-element range such as (2, 2) is valid.
        If list.isValid(start_index, end_index) = False Then Return False Else Return end_index >= start_index
    End Function

    ''' <summary>
    ''' Executes Dispose on all items of the collection and afterwards calls the Clear
    ''' method. Obviously, only types implementing IDisposable will be disposed
    ''' </summary>
    ''' <param name="list">A collection of disposable object which should be removed from list
    ''' and will be disposed. Fails if the list is nothing.</param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub DisposeItemsAndClearList(ByVal list As IList)
        If list Is Nothing OrElse list.Count = 0 Then Exit Sub
        ' Items that do not implement IDisposable are skipped here but are still removed by Clear.
        For Each ele As Object In list
            If TypeOf ele Is IDisposable Then CType(ele, IDisposable).Dispose()
        Next
        list.Clear()
    End Sub

    Sub New()
        ' Runs once, when the module is first used. A failed license check leaves every extension
        ' in this module unusable.
        LicenseManager.Validate(GetType(IListExtensions))
    End Sub
End Module
End Namespace
