Namespace Commands
    ''' <summary>
    ''' A command that can be run, undone and redone; CanExecute and GetErrorCode tell whether it
    ''' may run and why not.
    ''' </summary>
    Public Interface IUndoableCommand

        Sub Undo()
        Sub Redo()
        Sub Execute()

        ''' <summary>
        ''' Performs validation to check whether the command is allowed or not
        ''' </summary>
        ''' <returns></returns>
        Function CanExecute() As Boolean
        ReadOnly Property CommandName() As String

        ''' <summary>
        ''' 0 is always passing, rest is failed defined on specific commands
        ''' </summary>
        ''' <returns></returns>
        Function GetErrorCode() As System.Enum
    End Interface
End Namespace
