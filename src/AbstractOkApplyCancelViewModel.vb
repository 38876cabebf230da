' Base view model for a dialog with OK, Apply, Cancel and Stop buttons that runs an undoable
' command asynchronously and exposes button and progress state for data binding. PerformAction
' gets a fresh command from the subclass and asks it to undo the previous command and then
' execute, while progress reports move _state. CancelCurrentAction runs concurrently while that
' await is pending: it cancels the token and sets Cancelling or Stopping, and PerformAction reads
' that state after the await to decide the outcome. Every state change raises PropertyChanged with
' an empty name, so all bound properties are re-read together.
Imports System.ComponentModel
Imports System.Threading

Public MustInherit Class AbstractOkApplyCancelViewModel
    Implements INotifyPropertyChanged

#Region "Properties"
    ''' <summary>
    ''' _command is the current command. _previousCommand is held only while an execution is in
    ''' flight and is cleared when a run completes normally.
    ''' </summary>
    Protected _command As AbstractUndoableCommand = Nothing
    Protected _previousCommand As AbstractUndoableCommand = Nothing
    Protected _cancellationTokenSource As CancellationTokenSource
    ''' <summary>
    ''' Nullable so it stays Nothing until the first button action. OK and Cancel set it to True;
    ''' Apply and Stop set it to False.
    ''' </summary>
    Protected _closeAfterOperation As Boolean?

    ''' <summary>
    ''' This single value drives every enabled, visible and progress-text property below.
    ''' </summary>
    Public Enum FormStatus
        Idle = 0
        Executing = 1
        UndoingBeforeOperation = 2
        Cancelling = 3
        Stopping = 4
    End Enum
    Protected _state As FormStatus

    Protected _operation As Task
#End Region

#Region "Constants"
    ''' <summary>
    ''' These strings must match the property names exactly, since they are used as PropertyChanged
    ''' names.
    ''' </summary>
    Public Const PI_ARE_INPUTS_ENABLED As String = "AreInputsEnabled"
    Public Const PI_IS_CANCEL_BUTTON_ENABLED As String = "IsCancelButtonEnabled"
    Public Const PI_IS_APPLY_BUTTON_ENABLED As String = "IsApplyButtonEnabled"
    Public Const PI_IS_STOP_BUTTON_ENABLED As String = "IsStopButtonEnabled"
    Public Const PI_IS_OK_BUTTON_ENABLED As String = "IsOKButtonEnabled"
    ' Visibility
    Public Const PI_IS_STOP_BUTTON_VISIBLE As String = "IsStopButtonVisible"
    Public Const PI_IS_APPLY_BUTTON_VISIBLE As String = "IsApplyButtonVisible"
    Public Const PI_IS_PROGRESS_BAR_VISIBLE As String = "IsProgressBarVisible"
    ' State
    Public Const PI_PROGRESS_BAR_TEXT As String = "ProgressBarText"
#End Region

#Region "Abstract functions"
    Protected MustOverride Function GetUndoErrorMessageFormatter() As Commands.IErrorCodeMessageFormatter
    Protected MustOverride Function GetExecuteErrorMessageFormatter() As Commands.IErrorCodeMessageFormatter
    Public MustOverride Function CreateCommand() As AbstractUndoableCommand
    Protected MustOverride Function IsCurrentCommandValid() As Boolean
    Protected MustOverride Function InputsChanged() As Boolean
    Protected MustOverride Sub UpdatePreviousValues()
#End Region

#Region "Interface implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' An empty name follows the INotifyPropertyChanged convention that all properties changed.
    ''' </summary>
    Public Sub OnPropertyChanged(str As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
    End Sub

#End Region

#Region "Watch Status"
    ''' <summary>
    ''' Progress(Of T) raises this on the synchronization context captured when it was constructed,
    ''' so state updates land on the caller's thread. Undoing maps to UndoingBeforeOperation and
    ''' Executing to Executing; other statuses leave the state unchanged.
    ''' </summary>
    Private Sub watchWayback_ProgressChanged(sender As Object, commandStatus As AbstractUndoableCommand.CommandStatus)
        Dim initExec As Boolean = commandStatus = AbstractUndoableCommand.CommandStatus.Undoing
        If initExec Then
            UpdateState(FormStatus.UndoingBeforeOperation)
        ElseIf commandStatus = AbstractUndoableCommand.CommandStatus.Executing Then
            UpdateState(FormStatus.Executing)
        End If
    End Sub
#End Region

#Region "Handle errors customization"
    ''' <summary>
    ''' The returned codes are passed to UndoPreviousAndExecuteAsync. The default is an empty list,
    ''' which subclasses can widen.
    ''' </summary>
    Protected Overridable Function AcceptableExecutionExceptions() As IEnumerable(Of AbstractUndoableCommand.ErrorCodes)

        Return New List(Of AbstractUndoableCommand.ErrorCodes)

    End Function
#End Region

#Region "Operations"
    ' State
    Protected Overridable Function GetProgressBarTextWhenUndoingBeforeAnExecution() As String

        Return "Undoing last executed command..."

    End Function

    Protected Overridable Function GetProgressBarTextWhenExecuting() As String

        Return "Executing command..."

    End Function

    Protected Overridable Function GetProgressBarTextWhenStoppingOperation() As String

        Return "Stop requested, trying to stop current action..."

    End Function

    Protected Overridable Function GetProgressBarTextWhenCancellingOperation() As String

        Return "Undoing all commands..."

    End Function
#End Region

#Region "Check for applying actions"
    ''' <summary>
    ''' True only when neither command is busy and the most recent action was OK or Cancel.
    ''' </summary>
    Public Function IsFormSupposedToClose() As Boolean
        ' Check if it has been expected to close (pressing the OK button), if OK button was pressed and the action to apply has been requested... if both are true: return true since we can proceed with the action!
        Return IsCommandBusy() = False AndAlso _closeAfterOperation.HasValue AndAlso _closeAfterOperation.Value
    End Function
#End Region

#Region "Command Status"
    ''' <summary>
    ''' Indicates whether we are still doing any execute, sending commands and such...
    ''' </summary>
    ''' <returns>true is we are still waiting for the execute of the command</returns>
    Public Function IsCommandBusy() As Boolean
        Return AbstractUndoableCommand.IsBusy(_command) OrElse AbstractUndoableCommand.IsBusy(_previousCommand)
    End Function

    Protected Function NeedsExecuting() As Boolean

        ' For example, if the command has already executed and the inputs are unchanged, this
        ' returns False and OK closes without running the command again.
        Return _command Is Nothing OrElse Not (_command.Status = AbstractUndoableCommand.CommandStatus.Executed) OrElse InputsChanged()

    End Function

#End Region

#Region "OK Button"
    ''' <summary>
    ''' Takes action after pressing the OK button
    ''' </summary>
    ''' <returns>A CommandResult informing of wether this operation was succesful or not</returns>
    Public Async Function OKAction() As Task(Of CommandResult)

        Dim result As CommandResult = Await PerformAction(True)

        Return result

    End Function
#End Region

#Region "Cancel Button"
    ''' <summary>
    ''' Takes action after pressing the Cancel button
    ''' </summary>
    ''' <returns>A CommandResult informing of wether this operation was succesful or not</returns>
    Public Async Function CancelAction() As Task(Of CommandResult)

        Dim result As CommandResult = Await CancelCurrentAction(True)

        Return result

    End Function
#End Region

#Region "Stop Button"
    ''' <summary>
    ''' Pressing stop will make the current operation stop
    ''' </summary>
    Public Async Function StopAction() As Task

        ' Passing False keeps the form open. The returned result is discarded, and it is Nothing
        ' whenever an operation is running.
        Await CancelCurrentAction(False)

    End Function
#End Region

#Region "Apply Button"
    ''' <summary>
    ''' Pressing apply will execute the current action (Crop, Flatten, OuterOffset, etc... all actions that change the document in some way) without closing the form
    ''' Could be thought of as merging the idea of OK and Cancel button at once
    ''' </summary>
    Public Async Function ApplyAction() As Task(Of CommandResult)

        Dim result As CommandResult = Await PerformAction(False)

        Return result

    End Function
#End Region

#Region "INotifyPropertyChanged implementation as properties"
    Public ReadOnly Property State As String
        Get
            Return Me._state.ToString
        End Get
    End Property
    Public ReadOnly Property AreInputsEnabled As Boolean
        Get
            Return Me._state = FormStatus.Idle
        End Get
    End Property

    Public ReadOnly Property IsCancelButtonEnabled As Boolean
        Get
            ' Cancel stays enabled while executing, so the user can abort. It is disabled only
            ' once a cancel or stop is already pending.
            Return Me._state <> FormStatus.Cancelling AndAlso Me._state <> FormStatus.Stopping
        End Get
    End Property

    Public ReadOnly Property IsApplyButtonEnabled As Boolean
        Get
            ' Requires Idle through IsApplyButtonVisible, plus valid inputs that differ from the
            ' last applied values.
            Return Me.IsCurrentCommandValid AndAlso Me.InputsChanged AndAlso Me.IsApplyButtonVisible
        End Get
    End Property

    Public ReadOnly Property IsStopButtonEnabled As Boolean
        Get
            Return Me._state = FormStatus.Executing OrElse Me._state = FormStatus.UndoingBeforeOperation
        End Get
    End Property

    Public ReadOnly Property IsOKButtonEnabled As Boolean
        Get
            Return Me._state = FormStatus.Idle AndAlso Me.IsCurrentCommandValid AndAlso Not AbstractUndoableCommand.IsBusy(Me._command)
        End Get
    End Property

    Public ReadOnly Property IsStopButtonVisible As Boolean
        Get
            Return Me._state <> FormStatus.Idle
        End Get
    End Property

    Public ReadOnly Property IsApplyButtonVisible As Boolean
        Get
            Return Me._state = FormStatus.Idle
        End Get
    End Property

    Public ReadOnly Property IsProgressBarVisible As Boolean
        Get
            Return Me._state <> FormStatus.Idle
        End Get
    End Property

    Public ReadOnly Property ProgressBarText As String
        Get
            ' The Idle state maps to an empty string, and each busy state maps to its overridable
            ' message.
            Dim status As String

            If Me._state = FormStatus.Stopping Then
                status = Me.GetProgressBarTextWhenStoppingOperation
            ElseIf Me._state = FormStatus.Cancelling Then
                status = Me.GetProgressBarTextWhenCancellingOperation
            ElseIf Me._state = FormStatus.UndoingBeforeOperation Then
                status = Me.GetProgressBarTextWhenUndoingBeforeAnExecution
            ElseIf Me._state = FormStatus.Executing Then
                status = Me.GetProgressBarTextWhenExecuting
            Else
                status = String.Empty
            End If

            Return status
        End Get
    End Property

    Public Sub UpdateProperties()
        OnPropertyChanged(String.Empty)
    End Sub

    ''' <summary>
    ''' Notifies even when the value is unchanged, which refreshes every bound property.
    ''' </summary>
    Protected Sub UpdateState(value As FormStatus)
        _state = value

        OnPropertyChanged(String.Empty)

    End Sub

#End Region

#Region "Z-Main"
    Protected Overridable Async Function PerformAction(ByVal closeFormAfterOperation As Boolean) As Task(Of CommandResult)

        ' Recorded before the early return, so IsFormSupposedToClose also sees it when no
        ' execution is needed.
        Me._closeAfterOperation = closeFormAfterOperation

        If (Me.NeedsExecuting = False) Then

            ' Nothing to do: success is reported without touching either command.
            Dim result As New CommandResult
            result.Success = True

            Return result

        Else

            ' The old command is kept so the new command can undo it first, and so it can be
            ' restored or undone after a stop or cancel.
            Me._previousCommand = Me._command
            Me._command = Me.CreateCommand()
            ' A new token source is created for each run. CancelCurrentAction cancels this one.
            Me._cancellationTokenSource = New CancellationTokenSource

            Dim executeWayback As CommandResult = Nothing
            Try

                Dim watchWayback As Progress(Of AbstractUndoableCommand.CommandStatus)
                watchWayback = New Progress(Of AbstractUndoableCommand.CommandStatus)
                AddHandler watchWayback.ProgressChanged, AddressOf Me.watchWayback_ProgressChanged

                executeWayback = Await Me._command.UndoPreviousAndExecuteAsync(Me._previousCommand, Me.GetExecuteErrorMessageFormatter(), Me._cancellationTokenSource.Token, Me.AcceptableExecutionExceptions, watchWayback)

                RemoveHandler watchWayback.ProgressChanged, AddressOf Me.watchWayback_ProgressChanged

            Catch ex As Exception
                ' On an exception the new command is discarded and the state returns to Idle
                ' before rethrowing. _previousCommand is left as it was.
                Me._command = Nothing
                Me.UpdateState(FormStatus.Idle)
                Throw
            End Try

            ' The state is read after the await because CancelCurrentAction may have changed it to
            ' Stopping or Cancelling while the command ran.
            If (Me._state = FormStatus.Stopping) Then

                Me.UpdateState(FormStatus.Idle)
                ' Stopping makes the previous command current again, so the next NeedsExecuting
                ' check compares against it.
                Me._command = Me._previousCommand

                Dim result As New CommandResult
                result.Success = False
                result.Stopped = True

                Return result

            ElseIf (Me._state = FormStatus.Cancelling) Then

                ' UndoPreviousCommand sets Cancelling and then Idle itself. The result reports the
                ' name of the new command, not the undone one.
                Await Me.UndoPreviousCommand(Me._previousCommand)
                Me.UpdateState(FormStatus.Idle)

                Dim result As New CommandResult
                result.Cancelled = True
                result.CommandName = Me._command.CommandName
                result.Success = False


                Return result
            Else

                ' Normal completion. Previous values are updated only on success, so InputsChanged
                ' keeps comparing against the last successful run.
                Me._previousCommand = Nothing
                If executeWayback.Success Then
                    Me.UpdatePreviousValues()
                End If

                Me.UpdateState(FormStatus.Idle)
                Return executeWayback
            End If
        End If

    End Function
#End Region

#Region "Undo Previous Command"
    Protected Overridable Async Function UndoPreviousCommand(command As AbstractUndoableCommand) As Task(Of CommandResult)

        ' Returns Nothing rather than a CommandResult when there is nothing to undo, so callers
        ' can receive Nothing.
        If command Is Nothing OrElse Not command.CanUndo Then
            Return Nothing
        End If

        Me.UpdateState(FormStatus.Cancelling)

        Dim result As CommandResult = Nothing

        Try

            Dim cts As New CancellationTokenSource
            ' A fresh token source is used, so this undo is not tied to the operation's
            ' cancellation. No error formatter is supplied.
            result = Await command.UndoAsync(Nothing, cts.Token, False)

        Catch ex As Exception

            Me.UpdateState(FormStatus.Idle)
            Throw

        End Try

        Me.UpdateState(FormStatus.Idle)

        Return result

    End Function
#End Region

#Region "Current Action Cancellation"
    ''' <summary>
    ''' When Idle, this undoes an already executed command. When busy, it only signals the running
    ''' PerformAction and returns immediately.
    ''' </summary>
    Protected Overridable Async Function CancelCurrentAction(ByVal cancelPressed As Boolean) As Task(Of CommandResult)

        Me._closeAfterOperation = cancelPressed

        If Me._state = FormStatus.Idle Then

            If Me._command Is Nothing Then

                Dim result = New CommandResult()
                result.Success = True

                Return result
            Else
                ' A command that never executed has nothing to revert, so success is returned
                ' directly.
                If Me._command.Status = AbstractUndoableCommand.CommandStatus.NotExecuted Then
                    Dim result As New CommandResult
                    result.Success = True

                    Return result
                Else
                    ' For example, after Apply has executed a command, Cancel reverts the applied
                    ' change here.
                    Dim result = Await Me.UndoPreviousCommand(Me._command)
                    Return result
                End If
            End If

        Else

            ' The running PerformAction completes the stop or cancel once its await returns. This
            ' call returns Nothing straight away.
            Me._cancellationTokenSource.Cancel()

            ' Request for the operation to be stopped
            Me.UpdateState(If(cancelPressed, FormStatus.Cancelling, FormStatus.Stopping))
            Return Nothing
        End If

    End Function
#End Region

End Class
