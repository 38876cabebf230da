Imports System.Threading
Imports ZaltaLor

Public Class TreeTests

#Region "J30 commands"

  Private Class AppendCommand
    Inherits AbstractUndoableCommand
    Private ReadOnly _items As List(Of String)
    Private ReadOnly _value As String
    Public FailWith As Exception

    Public Sub New(items As List(Of String), value As String)
      _items = items
      _value = value
    End Sub

    Public Overrides ReadOnly Property CommandName As String
      Get
        Return "Append " & _value
      End Get
    End Property

    Protected Overrides Sub InternalBackup()
    End Sub

    Protected Overrides Sub InternalExecute(Optional token As CancellationToken = Nothing)
      _items.Add(_value)
      If FailWith IsNot Nothing Then Throw FailWith
    End Sub

    Protected Overrides Sub InternalUndo(Optional token As CancellationToken = Nothing)
      _items.Remove(_value)
    End Sub

    Protected Overrides Function GetInternalExecutionErrors() As List(Of ErrorCodes)
      Return If(_value = "", New List(Of ErrorCodes) From {ErrorCodes.InvalidValue}, New List(Of ErrorCodes))
    End Function

    Protected Overrides Function GetInternalUndoErrors() As List(Of ErrorCodes)
      Return New List(Of ErrorCodes)
    End Function
  End Class

  Private Class AppendViewModel
    Inherits AbstractOkApplyCancelViewModel
    Public ReadOnly Items As New List(Of String)
    Public Input As String
    Private _applied As String

    Protected Overrides Function GetUndoErrorMessageFormatter() As Commands.IErrorCodeMessageFormatter
      Return Nothing
    End Function
    Protected Overrides Function GetExecuteErrorMessageFormatter() As Commands.IErrorCodeMessageFormatter
      Return Nothing
    End Function
    Public Overrides Function CreateCommand() As AbstractUndoableCommand
      Return New AppendCommand(Items, Input)
    End Function
    Protected Overrides Function IsCurrentCommandValid() As Boolean
      Return Input <> ""
    End Function
    Protected Overrides Function InputsChanged() As Boolean
      Return Input <> _applied
    End Function
    Protected Overrides Sub UpdatePreviousValues()
      _applied = Input
    End Sub
  End Class

  <Fact>
  Public Sub CommandUndoesAndRedoes()
    Dim items As New List(Of String)
    Dim command As New AppendCommand(items, "a")
    command.Execute()
    Assert.Equal({"a"}, items)
    Assert.True(command.CanUndo)
    command.Undo()
    Assert.Empty(items)
    Assert.True(command.CanRedo)
    command.Redo()
    Assert.Equal({"a"}, items)
    Assert.Equal(AbstractUndoableCommand.CommandStatus.Executed, command.Status)
  End Sub

  <Fact>
  Public Async Function DialogAppliesThenOkReplacesThenCancelUndoes() As Task
    Dim model As New AppendViewModel With {.Input = "a"}
    Dim result = Await model.ApplyAction()
    Assert.True(result.Success)
    Assert.False(model.IsFormSupposedToClose)
    model.Input = "b"
    result = Await model.OKAction()
    Assert.Equal({"b"}, model.Items)
    Assert.True(model.IsFormSupposedToClose)
    result = Await model.CancelAction()
    Assert.True(result.Success)
    Assert.Empty(model.Items)
  End Function

  <Fact>
  Public Async Function FailingCommandIsRolledBackAndNotKept() As Task
    Dim items As New List(Of String)
    Dim command As New AppendCommand(items, "a") With {.FailWith = New InvalidOperationException("disk full")}
    Dim ex = Assert.Throws(Of AbstractUndoableCommand.CommandException)(Sub() command.Execute())
    Assert.Equal(AbstractUndoableCommand.ErrorCodes.UnknownErrorOccurredWhileExecuting, Assert.Single(ex.Errors))
    Assert.IsType(Of InvalidOperationException)(ex.InnerException)
    Assert.Empty(items)
    Assert.Equal(AbstractUndoableCommand.CommandStatus.NotExecuted, command.Status)
    Dim result = Await command.ExecuteAsync(Nothing, CancellationToken.None, True)
    Assert.False(result.Success)
    Assert.Equal("Append a", result.CommandName)
    Assert.Empty(items)
  End Function

  <Fact>
  Public Sub CommandRefusesInvalidInputAndWrongOrder()
    Dim items As New List(Of String)
    Dim invalid As New AppendCommand(items, "")
    Assert.False(invalid.CanExecute)
    Assert.Equal(AbstractUndoableCommand.ErrorCodes.InvalidValue, invalid.GetErrorCode())
    Assert.Throws(Of AbstractUndoableCommand.CommandException)(Sub() invalid.Execute())
    Assert.Equal(AbstractUndoableCommand.CommandStatus.NotExecuted, invalid.Status)

    Dim command As New AppendCommand(items, "a")
    Assert.Equal(AbstractUndoableCommand.ErrorCodes.NotExecuted, Assert.Single(command.GetUndoErrorCodes()))
    command.Execute()
    Assert.Equal(AbstractUndoableCommand.ErrorCodes.AlreadyExecuted, command.GetErrorCode())
    Assert.False(command.CanRedo)
    Dim ex = Assert.Throws(Of AbstractUndoableCommand.CommandException)(Sub() command.Execute())
    Assert.Contains(AbstractUndoableCommand.ErrorCodes.AlreadyExecuted, ex.Errors)
    Assert.Equal({"a"}, items)
  End Sub

#End Region

End Class
