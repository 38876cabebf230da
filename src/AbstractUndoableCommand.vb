' Provides a base for undoable commands. A status value (NotExecuted, Executing, Executed,
' Undoing, Undone) wraps the abstract InternalBackup, InternalExecute and InternalUndo steps that
' derived classes supply. Execute, Redo and Undo first build a list of error codes from the status
' and from derived-class checks, and throw CommandException if the list is not empty. They then
' switch status, run the internal step and switch status again. If the step is cancelled or fails,
' the opposite step runs as a rollback and the earlier status is restored. The Async functions run
' these calls through Task.Run and turn cancellation, and optionally errors, into CommandResult
' values.
Imports System.Threading


''' <summary>
''' Base class which defines the generic methods and state an UndoableCommand should expose, the purpose
''' of the Undoable commands is to allow interaction with the rest of mhe
''' </summary>
Partial Public MustInherit Class AbstractUndoableCommand
    Implements Commands.IUndoableCommand

#Region "Nested Types"

    ''' <summary>
    ''' Executing and Undoing are transient: they are set only while an internal step runs, and
    ''' IsBusy reports them.
    ''' </summary>
    Public Enum CommandStatus
        NotExecuted
        Executed
        Undone
        Executing
        Undoing
    End Enum

    ''' <summary>
    ''' Check methods collect these codes into lists. None is returned by GetErrorCode when nothing
    ''' blocks execution.
    ''' </summary>
    Public Enum ErrorCodes
        None
        AlreadyExecuted
        AlreadyUndone
        NotExecuted
        InvalidValue
        InvalidInputs
        NullDrill
        IndexOutofRange
        NothingToOperateOn
        NullProject
        NullScenario
        NullRingset
        NullRing
        NullRingEntity
        NullHole
        NullCharge
        NullBlast
        NullPrimingPoint
        NullDetonator
        NullBackup
        RingNotEditable
        InBlast
        ObjectToAddIsNothing
        ObjectToAddAlreadyExistsInTargetList
        ObjectToRemoveIsNothing
        ObjectToRemoveDoesNotExistInTargetList
        ObjectToAddIsInvalid
        ObjectNameIsEmpty
        ObjectsSelectedAreInvalid
        ObjectToModifyIsNotEditable
        SourceHoleNotInRing
        SourceScenarioBlastsHaveChanged
        SourceScenarioNotInProject
        SourceRingsetNotInScenario
        SourceRingNotInRingset
        SourceRingNotInList
        SourceChargeNotInHole
        SourceChargeNotInRing
        SourceRingIsNotBackupRing
        UnknownErrorOccurredWhileExecuting
        UnknownErrorOccurredWhileBackingUp
        UnknownErrorOccurredWhileUndoing
        UnknownErrorOccurredWhileRecoveringFromAnUndoError
        UnknownErrorOccurredWhileRecoveringFromAnExecutionError
        UnknownErrorOccurredWhileRecoveringFromARedoError
        UnknownErrorOccurredWhileRedoing
        UnknownErrorOccurredAfterOperationCancelled
        ValueIsNegative
        ValueTooSmall
        ValueTooLarge
        ValueCausesOverlap
        ValueCausesInvalidObject
        InSlot
        ChargesNotInRing
        DiameterTooSmall
        ChargeNotInHole
        ChargeNotInActiveRing
        DiameterTooBig
        HoleNotLongEnough
        ResultingChargeIsSmallerThanMinimumChargeLength
        ResultingChargeWouldOverlapAnotherCharge
        ChargeNotInScenario
        DetonatorIsNotPyrotechnic
        DelayNumberNotInDetonator
        IncompleteBackup
        NoLoadingParametersSet
        NoExplosiveDefinedForLoadingParameters
        CanNotAddChargeToSelectedLocation
        NoPrimingParametersSet
        LocationToAddChargeUndefined
        IsLocked
        IsSurveyed
    End Enum

    Partial Public Class CommandException
        Inherits Exception

        ''' <summary>
        ''' No message is passed to the base, so Message keeps the default Exception text and only
        ''' Errors carries the codes.
        ''' </summary>
        Public Sub New(codes As IEnumerable(Of ErrorCodes))
            Errors = codes
        End Sub

        ''' <summary>
        ''' The message is the enum member name, for example "UnknownErrorOccurredWhileExecuting",
        ''' and Errors holds that single code.
        ''' </summary>
        Public Sub New(code As ErrorCodes, innerException As Exception)
            MyBase.New(code.ToString(), innerException)
            Errors = {code}
        End Sub

        Public Property Errors() As IEnumerable(Of ErrorCodes)

    End Class

#End Region

#Region "Fields"

    ''' <summary>
    ''' Raised on every transition, including rollbacks, so a successful Execute raises it twice:
    ''' once for Executing and once for Executed.
    ''' </summary>
    Public Event CommandStatusChanged(command As AbstractUndoableCommand)

    Private _status As CommandStatus

    ''' <summary>
    ''' Holds the status from before the latest transition. The rollback paths use it to return to
    ''' where the call started.
    ''' </summary>
    Protected _previousStatus As CommandStatus

    ''' <summary>
    ''' Derived classes set this. When True, InternalBackup runs on each Execute but not on Redo.
    ''' </summary>
    Protected _backupBeforeExecuting As Boolean

#End Region


#Region "Properties"

    Public MustOverride ReadOnly Property CommandName As String Implements Commands.IUndoableCommand.CommandName

    Public ReadOnly Property Status As CommandStatus
        Get
            Return _status
        End Get
    End Property
    ''' <summary>
    ''' The old status must be saved before the new one is assigned, or RestorePreviousStatus would
    ''' have nothing to return to.
    ''' </summary>
    Private Sub OnStatusChanged(newStatus As CommandStatus)
        _previousStatus = _status
        _status = newStatus
        RaiseEvent CommandStatusChanged(Me)
    End Sub

    ''' <summary>
    ''' This is correct only right after a single transition. After Executed→Undoing the previous
    ''' value is Executed, so this restores Executed; a second call would switch back to Undoing.
    ''' </summary>
    Private Sub RestorePreviousStatus()
        OnStatusChanged(_previousStatus)
    End Sub

#End Region

#Region "Methods"

    Public Sub Execute() Implements Commands.IUndoableCommand.Execute
        Execute(CancellationToken.None)
    End Sub

    ''' <summary>
    ''' Each check runs before any status change, so a rejected call leaves the status untouched and
    ''' raises no event.
    ''' </summary>
    Public Sub Execute(token As CancellationToken)
        Try
            ' Check for cancelled token
            If token <> Nothing Then token.ThrowIfCancellationRequested()

            ' Get the execution error codes
            Dim codes As List(Of ErrorCodes) = GetExecutionErrorCodes()
            If codes.Any Then
                Throw New CommandException(codes)
            End If

            ' Change status to executing
            OnStatusChanged(CommandStatus.Executing)

            ' The backup runs while the status is Executing, so an exception from it is rolled
            ' back with InternalUndo like any execution failure.
            If _backupBeforeExecuting Then Me.InternalBackup()
            ' Execute
            InternalExecute(token)

            OnStatusChanged(CommandStatus.Executed)
        Catch ex As OperationCanceledException
            Try
                ' A cancellation from the initial token check arrives while the status is still
                ' the old value, so no rollback runs. Only a cancellation raised during backup or
                ' InternalExecute is undone. For example, NotExecuted→Executing, then cancel, then
                ' InternalUndo leaves the status at NotExecuted.
                Dim wasExecuting As Boolean = _status = CommandStatus.Executing
                ' Undo the incomplete execution.
                If wasExecuting Then
                    InternalUndo()
                    RestorePreviousStatus()
                End If
            Catch ex2 As Exception
                ' This shouldn't usually happen.                    
                Throw New CommandException(ErrorCodes.UnknownErrorOccurredAfterOperationCancelled, ex2)
            End Try
            ' The cancellation is always rethrown after the rollback, whichever token was
            ' cancelled.
            Throw
        Catch exCommand As CommandException
            ' This rethrows unchanged, so callers see the original codes, including those from the
            ' pre-check, rather than a wrapped unknown error.
            Throw
        Catch ex As Exception
            Try
                ' The rollback InternalUndo gets no token, so the recovery itself cannot be
                ' cancelled.
                InternalUndo()
                RestorePreviousStatus()
            Catch ex2 As Exception
                ' This shouldn't usually happen.                    
                Throw New CommandException(ErrorCodes.UnknownErrorOccurredWhileRecoveringFromAnExecutionError, ex2)
            End Try
            ' The original failure becomes the InnerException of the wrapping CommandException.
            Throw New CommandException(ErrorCodes.UnknownErrorOccurredWhileExecuting, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each call goes through GetExecutionErrorCodes and therefore runs the BeforeExecute hook.
    ''' </summary>
    Public Function CanExecute() As Boolean Implements Commands.IUndoableCommand.CanExecute
        Return GetExecutionErrorCodes().Any = False
    End Function

    ''' <summary>
    ''' Returns the first blocking code in the order GetExecutionErrorCodes builds it, or None when
    ''' the list is empty.
    ''' </summary>
    Public Function GetErrorCode() As [Enum] Implements Commands.IUndoableCommand.GetErrorCode
        Dim codes = GetExecutionErrorCodes()
        If codes Is Nothing Then Return ErrorCodes.None

        Dim code As ErrorCodes = ErrorCodes.None
        If codes.Any Then code = codes.First
        Return code
    End Function

    ''' <summary>
    ''' The status code comes first, then the BeforeExecute hook runs, then the derived-class codes
    ''' are appended. Any status other than NotExecuted adds AlreadyExecuted, and a Nothing result
    ''' from the derived class counts as no errors.
    ''' </summary>
    Public Function GetExecutionErrorCodes() As List(Of ErrorCodes)
        Dim codes As New List(Of ErrorCodes)

        If _status <> CommandStatus.NotExecuted Then codes.Add(ErrorCodes.AlreadyExecuted)

        ' Get pre/post execution error codes
        BeforeExecute()

        Dim executionErrorCodes As List(Of ErrorCodes) = GetInternalExecutionErrors()

        If Not executionErrorCodes Is Nothing AndAlso executionErrorCodes.Any Then
            codes.AddRange(executionErrorCodes)
        End If
        Return codes
    End Function

    ''' <summary>
    ''' This hook is called on every execution check, before GetInternalExecutionErrors, so derived
    ''' classes can refresh state that their checks read.
    ''' </summary>
    Protected Overridable Sub BeforeExecute()

    End Sub

    Public Sub Redo() Implements Commands.IUndoableCommand.Redo
        Redo(CancellationToken.None)
    End Sub

    ''' <summary>
    ''' This follows the same flow as Execute, but it uses GetRedoErrorCodes and never calls
    ''' InternalBackup.
    ''' </summary>
    Public Sub Redo(token As CancellationToken)
        Try
            ' Check for cancelled token
            If token <> Nothing Then token.ThrowIfCancellationRequested()

            ' If can not redo throw an exception
            Dim codes As List(Of ErrorCodes) = GetRedoErrorCodes()
            If codes.Any Then Throw New CommandException(codes)

            ' Change status to redoing
            OnStatusChanged(CommandStatus.Executing)

            ' Redo
            InternalExecute(token)
            OnStatusChanged(CommandStatus.Executed)
        Catch ex As OperationCanceledException
            Try
                ' The rollback logic matches Execute. For example, Undone→Executing, then a
                ' cancellation in InternalExecute, then InternalUndo restores Undone.
                Dim wasExecuting As Boolean = _status = CommandStatus.Executing
                ' Undo the incomplete execution.
                If wasExecuting Then
                    InternalUndo()
                    RestorePreviousStatus()
                End If
            Catch ex2 As Exception
                ' This shouldn't usually happen.                    
                Throw New CommandException(ErrorCodes.UnknownErrorOccurredAfterOperationCancelled, ex2)
            End Try
            Throw
        Catch exCommand As CommandException
            Throw
        Catch ex As Exception
            Try
                InternalUndo()
                RestorePreviousStatus()
            Catch ex2 As Exception
                ' This shouldn't usually happen.                    
                Throw New CommandException(ErrorCodes.UnknownErrorOccurredWhileRecoveringFromARedoError, ex2)
            End Try
            Throw New CommandException(ErrorCodes.UnknownErrorOccurredWhileRedoing, ex)
        End Try

    End Sub

    ''' <summary>
    ''' GetExecutionErrorCodes always adds AlreadyExecuted when the status is Undone, so that one
    ''' code is removed. For example, [AlreadyExecuted] becomes empty and the method returns True,
    ''' while [AlreadyExecuted, NullHole] still returns False.
    ''' </summary>
    Public Function CanRedo() As Boolean
        If _status <> CommandStatus.Undone Then Return False
        Dim allErrorCodes = GetExecutionErrorCodes()
        If allErrorCodes.Contains(ErrorCodes.AlreadyExecuted) Then allErrorCodes.Remove(ErrorCodes.AlreadyExecuted)
        Return allErrorCodes.Any = False
    End Function

    ''' <summary>
    ''' Status codes are appended to the derived-class list. Only NotExecuted and Executed add one,
    ''' so Undone passes the status part of the check.
    ''' </summary>
    Public Function GetRedoErrorCodes() As List(Of ErrorCodes)
        Dim codes As List(Of ErrorCodes) = GetInternalExecutionErrors()
        If _status = CommandStatus.NotExecuted Then codes.Add(ErrorCodes.NotExecuted)
        If _status = CommandStatus.Executed Then codes.Add(ErrorCodes.AlreadyExecuted)
        Return codes
    End Function

    Public Sub Undo() Implements Commands.IUndoableCommand.Undo
        Undo(CancellationToken.None)
    End Sub

    ''' <summary>
    ''' Undo mirrors Execute in reverse: the forward step is InternalUndo and the rollback is
    ''' InternalExecute.
    ''' </summary>
    Public Sub Undo(token As CancellationToken)
        Try
            ' Check for cancelled token
            If token <> Nothing Then token.ThrowIfCancellationRequested()

            ' Return the list of error code.
            Dim codes As List(Of ErrorCodes) = GetUndoErrorCodes()

            ' If can not undo throw an exception
            If codes.Any Then Throw New CommandException(codes)

            ' Change status to undoing
            OnStatusChanged(CommandStatus.Undoing)

            ' Undo
            InternalUndo(token)

            OnStatusChanged(CommandStatus.Undone)
        Catch ex As OperationCanceledException
            Try
                ' Restoring after Executed→Undoing gives Executed again once InternalExecute has
                ' re-applied the command.
                Dim wasUndoing As Boolean = _status = CommandStatus.Undoing
                ' Redo the incomplete undo.
                If wasUndoing Then
                    InternalExecute()
                    RestorePreviousStatus()
                End If
            Catch ex2 As Exception
                ' This shouldn't usually happen.                    
                Throw New CommandException(ErrorCodes.UnknownErrorOccurredAfterOperationCancelled, ex2)
            End Try
            Throw
        Catch exCommand As CommandException
            Throw
        Catch ex As Exception
            ' Best recovery
            Try
                ' InternalExecute is called without a token, so this recovery runs to completion
                ' regardless of cancellation.
                InternalExecute()
                RestorePreviousStatus()
            Catch ex2 As Exception
                ' This shouldn't usually happen.                    
                Throw New CommandException(ErrorCodes.UnknownErrorOccurredWhileRecoveringFromAnUndoError, ex2)
            End Try
            Throw New CommandException(ErrorCodes.UnknownErrorOccurredWhileUndoing, ex)
        End Try
    End Sub

    Public Function CanUndo() As Boolean
        Return GetUndoErrorCodes().Any = False
    End Function

    ''' <summary>
    ''' Codes carried by a CommandException take priority. Otherwise the undo codes are recomputed,
    ''' and FirstOrDefault yields None, the enum's zero member, when the list is empty.
    ''' </summary>
    Private Function GetUndoErrorCode(ex As Exception) As ErrorCodes
        Dim commandError = TryCast(ex, CommandException)
        If commandError IsNot Nothing AndAlso commandError.Errors IsNot Nothing AndAlso commandError.Errors.Any Then Return commandError.Errors.First
        Return GetUndoErrorCodes().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Only Undone and NotExecuted add status codes, so undo passes the status check only from
    ''' Executed, Executing or Undoing.
    ''' </summary>
    Public Function GetUndoErrorCodes() As List(Of ErrorCodes)
        Dim codes As List(Of ErrorCodes) = GetInternalUndoErrors()
        If _status = CommandStatus.Undone Then codes.Add(ErrorCodes.AlreadyUndone)
        If _status = CommandStatus.NotExecuted Then codes.Add(ErrorCodes.NotExecuted)
        Return codes
    End Function

    ''' <summary>
    ''' Returns true if the command is running otherwise false.
    ''' </summary>
    ''' <param name="command">The command to test</param>
    ''' <returns>True if the command is running otherwise false</returns>
    Public Shared Function IsBusy(command As AbstractUndoableCommand) As Boolean
        ' A Nothing command counts as not busy.
        Return (command IsNot Nothing AndAlso (command.Status = CommandStatus.Executing OrElse command.Status = CommandStatus.Undoing))
    End Function

#End Region

#Region "Abstracts"

    ''' <summary>
    ''' Runs inside Execute after the status becomes Executing, and only when _backupBeforeExecuting
    ''' is True.
    ''' </summary>
    Protected MustOverride Sub InternalBackup()

    ''' <summary>
    ''' Also used as the rollback for a failed or cancelled Undo, where it is called without a
    ''' token.
    ''' </summary>
    Protected MustOverride Sub InternalExecute(Optional token As CancellationToken = Nothing)

    Protected MustOverride Function GetInternalExecutionErrors() As List(Of ErrorCodes)

    ''' <summary>
    ''' Also used as the rollback for a failed or cancelled Execute or Redo, where it is called
    ''' without a token.
    ''' </summary>
    Protected MustOverride Sub InternalUndo(Optional token As CancellationToken = Nothing)

    Protected MustOverride Function GetInternalUndoErrors() As List(Of ErrorCodes)

#End Region

#Region "Async"

    ''' <summary>
    ''' When handleErrors is False, any failure other than cancellation propagates to the caller
    ''' instead of becoming a result.
    ''' </summary>
    Public Async Function ExecuteAsync(errorMessageFormatter As Commands.IErrorCodeMessageFormatter, token As CancellationToken, handleErrors As Boolean) As Task(Of CommandResult)

        Try

            ' Passing the token to Task.Run means an already-cancelled token stops the work from
            ' starting, and the await then throws OperationCanceledException, which the first
            ' Catch handles.
            Await Task.Run(Sub() Execute(token), token)

        Catch ex As OperationCanceledException

            Dim result As New CommandResult
            result.Success = False
            result.CommandName = CommandName
            result.Cancelled = True
            Return result

        Catch ex As Exception

            If handleErrors Then

                ' The formatter receives the first execution code recomputed at this point, not a
                ' code taken from the caught exception. The Undo path differs in this respect.
                Dim errorMessage As String =
                    If(errorMessageFormatter IsNot Nothing AndAlso Command() IsNot Nothing,
                                                        errorMessageFormatter.GetErrorString(GetErrorCode()),
                                                        ex.Message)

                Dim result As New CommandResult
                result.Success = False
                result.Message = errorMessage
                result.CommandName = CommandName
                Return result

            Else
                Throw
            End If

        End Try

        Dim successResult As New CommandResult
        successResult.Success = True
        successResult.CommandName = CommandName
        Return successResult

    End Function

    ''' <summary>
    ''' Undoes previousCommand first, if it can be undone, and then executes this command. Failures
    ''' of this command are turned into results only for the codes listed in
    ''' commandExceptionsToHandle.
    ''' </summary>
    Public Async Function UndoPreviousAndExecuteAsync(previousCommand As AbstractUndoableCommand,
                                             errorMessageFormatter As Commands.IErrorCodeMessageFormatter,
                                             token As CancellationToken,
                                             commandExceptionsToHandle As IEnumerable(Of AbstractUndoableCommand.ErrorCodes),
                                             progress As IProgress(Of AbstractUndoableCommand.CommandStatus)) As Task(Of CommandResult)

        Dim result As CommandResult = Nothing

        If previousCommand IsNot Nothing AndAlso previousCommand.CanUndo Then

            If progress IsNot Nothing Then
                progress.Report(CommandStatus.Undoing)
            End If

            ' undo the last command before throwing the exception to the user.
            result = Await previousCommand.UndoAsync(Nothing, token, False)

            ' return if not succeeded
            If Not result.Success Then Return result

        End If

        Try
            If progress IsNot Nothing Then
                progress.Report(CommandStatus.Executing)
            End If
            ' see if we can execute without error
            result = Await ExecuteAsync(errorMessageFormatter, token, False)

        Catch ex As Exception

            Dim commandError = TryCast(ex, CommandException)

            ' this may result in a grayed out redo button. but we have undone the previous command so
            ' we can live with this.

            If commandError IsNot Nothing AndAlso commandExceptionsToHandle IsNot Nothing Then

                ' Execute wraps unexpected failures as UnknownErrorOccurredWhileExecuting, so
                ' listing that code here also turns those failures into results.
                Dim specificErrorCodesToHandle = commandError.Errors.Where(Function(err) commandExceptionsToHandle.Contains(err))

                If specificErrorCodesToHandle.Any Then
                    Return New CommandResult With {
                         .Success = False,
                         .Message = errorMessageFormatter.GetErrorString(specificErrorCodesToHandle.First),
                         .CommandName = CommandName
                    }
                End If
            End If

            ' if no details provided then re-throw the error.
            Throw

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Matches ExecuteAsync, except the error code comes from GetUndoErrorCode, which prefers the
    ''' codes inside the caught CommandException.
    ''' </summary>
    Public Async Function UndoAsync(errorMessageFormatter As Commands.IErrorCodeMessageFormatter,
                              token As CancellationToken, handleErrors As Boolean) As Task(Of CommandResult)

        Try

            Await Task.Run(Sub() Undo(token), token)

        Catch ex As OperationCanceledException

            Dim result As New CommandResult
            result.Success = False
            result.CommandName = CommandName
            result.Cancelled = True
            Return result

        Catch ex As Exception

            If handleErrors Then

                Dim errorMessage As String =
                    If(errorMessageFormatter IsNot Nothing AndAlso Command() IsNot Nothing,
                                                        errorMessageFormatter.GetErrorString(GetUndoErrorCode(ex)),
                                                        ex.Message)

                Dim result As New CommandResult
                result.Success = False
                result.Message = errorMessage
                result.CommandName = CommandName
                Return result

            Else
                Throw
            End If

        End Try

        ' An Undo that completes while cancellation is requested late is reported as both
        ' successful and cancelled.
        If token.IsCancellationRequested Then
            Return New CommandResult With {
                 .Success = True,
                 .Cancelled = True,
                 .CommandName = CommandName
             }
        Else
            Return New CommandResult With {
                 .Success = True,
                 .CommandName = CommandName
             }
        End If

    End Function

    ''' <summary>
    ''' Any failure other than cancellation is rethrown, and no message formatting is done.
    ''' </summary>
    Public Async Function UndoAsync(token As CancellationToken) As Task(Of CommandResult)

        Try

            Await Task.Run(Sub() Undo(token), token)

        Catch ex As OperationCanceledException

            ' If cancelled by the user ok, do nothing else

            Return New CommandResult With {
                    .Success = False,
                    .CommandName = CommandName,
                    .Cancelled = True
                }

        Catch ex As Exception
            Throw
        End Try

        Return New CommandResult With {
             .Success = True,
             .CommandName = CommandName
         }

    End Function

#End Region

End Class
