''' <summary>
''' Outcome of running, undoing or stopping a command, as returned by the async helpers of
''' AbstractUndoableCommand and the buttons of AbstractOkApplyCancelViewModel.
''' </summary>
Public Class CommandResult
    Public Property Success As Boolean
    Public Property CommandName As String
    Public Property Cancelled As Boolean
    Public Property Stopped As Boolean
    Public Property Message As String
End Class
