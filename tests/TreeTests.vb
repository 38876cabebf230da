Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing
Imports ZaltaLor
Imports ZaltaLor.Notification
Imports ZaltaLor.SVG
Imports ZaltaLor.ProjectTree
Imports ZaltaLor.Rendering
Imports ZaltaLor.Common.Math.Geometry

''' <summary>
''' Sharing one xUnit collection name with the other test classes here makes xUnit run these classes
''' one after another instead of in parallel with each other.
''' </summary>
<Collection("Licensed")>
Public Class TreeTests

#Region "Commands"

  ''' <summary>
  ''' Test command whose execute step appends its value to the caller's list and whose undo step
  ''' removes it. It has two optional hooks that drive the failure and cancellation tests below.
  ''' </summary>
  Private Class AppendCommand
    Inherits AbstractUndoableCommand
    ''' <summary>
    ''' Holds the caller's list itself, not a copy, so a test can inspect the list to see every
    ''' execute, undo and rollback.
    ''' </summary>
    Private ReadOnly _items As List(Of String)
    Private ReadOnly _value As String
    ''' <summary>
    ''' Thrown after the value is already appended, so a test expecting an empty list proves the
    ''' base class undid the partial work.
    ''' </summary>
    Public FailWith As Exception
    ''' <summary>
    ''' When set, execution blocks on this gate and checks the token only once the gate opens. This
    ''' lets a test press Cancel while the command is still running.
    ''' </summary>
    Public Hold As ManualResetEventSlim

    Public Sub New(items As List(Of String), value As String)
      _items = items
      _value = value
    End Sub

    Public Overrides ReadOnly Property CommandName As String
      Get
        Return "Append " & _value
      End Get
    End Property

    ''' <summary>
    ''' Nothing to back up, because undo removes the value directly from the list.
    ''' </summary>
    Protected Overrides Sub InternalBackup()
    End Sub

    Protected Overrides Sub InternalExecute(Optional token As CancellationToken = Nothing)
      ' The append comes before the throw on purpose, so a failure always leaves something for the
      ' rollback to undo.
      _items.Add(_value)
      If FailWith IsNot Nothing Then Throw FailWith
      If Hold IsNot Nothing Then
        ' Blocks until the test calls Set. A cancellation requested meanwhile is noticed only on
        ' the next line, after the gate opens.
        Hold.Wait()
        token.ThrowIfCancellationRequested()
      End If
    End Sub

    Protected Overrides Sub InternalUndo(Optional token As CancellationToken = Nothing)
      ' List.Remove drops only the first matching entry. If the list held "a" twice, undoing one
      ' command would leave one "a".
      _items.Remove(_value)
    End Sub

    Protected Overrides Function GetInternalExecutionErrors() As List(Of ErrorCodes)
      ' An empty value is the only invalid input. It makes CanExecute false and GetErrorCode
      ' return InvalidValue, as the test at the Commands region end expects.
      Return If(_value = "", New List(Of ErrorCodes) From {ErrorCodes.InvalidValue}, New List(Of ErrorCodes))
    End Function

    Protected Overrides Function GetInternalUndoErrors() As List(Of ErrorCodes)
      Return New List(Of ErrorCodes)
    End Function
  End Class

  ''' <summary>
  ''' Dialog model for the Apply/OK/Cancel tests. Every command it builds appends Input to Items.
  ''' _applied remembers the input of the last run so the model can tell whether there are unapplied
  ''' edits.
  ''' </summary>
  Private Class AppendViewModel
    Inherits AbstractOkApplyCancelViewModel
    Public ReadOnly Items As New List(Of String)
    Public Input As String
    Public Hold As ManualResetEventSlim
    Private _applied As String

    Protected Overrides Function GetUndoErrorMessageFormatter() As Commands.IErrorCodeMessageFormatter
      Return Nothing
    End Function
    Protected Overrides Function GetExecuteErrorMessageFormatter() As Commands.IErrorCodeMessageFormatter
      Return Nothing
    End Function
    Public Overrides Function CreateCommand() As AbstractUndoableCommand
      ' Each call builds a fresh command that shares Items and the current Hold gate. A command
      ' created while Hold is set therefore blocks inside its execute step.
      Return New AppendCommand(Items, Input) With {.Hold = Hold}
    End Function
    Protected Overrides Function IsCurrentCommandValid() As Boolean
      ' Mirrors the command's own rule that an empty value cannot run.
      Return Input <> ""
    End Function
    Protected Overrides Function InputsChanged() As Boolean
      ' Example: after Apply with "a" and then Input set to "b", this returns True, so OK has a
      ' change to run.
      Return Input <> _applied
    End Function
    Protected Overrides Sub UpdatePreviousValues()
      ' Records the input that was just run, so the next InputsChanged compares against it.
      _applied = Input
    End Sub
  End Class

  <Fact>
  Public Sub CommandUndoesAndRedoes()
    Dim items As New List(Of String)
    Dim command As New AppendCommand(items, "a")
    ' Execute, Undo and Redo run in order, and the status ends back at Executed after the redo.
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
    ' Apply runs the command but keeps the form open.
    Dim result = Await model.ApplyAction()
    Assert.True(result.Success)
    Assert.False(model.IsFormSupposedToClose)
    model.Input = "b"
    ' Items ends as {"b"}, not {"a","b"}. So OK with changed input undoes the applied "a" before
    ' appending "b".
    result = Await model.OKAction()
    Assert.Equal({"b"}, model.Items)
    Assert.True(model.IsFormSupposedToClose)
    ' Cancel after OK undoes the "b" too, leaving the list empty.
    result = Await model.CancelAction()
    Assert.True(result.Success)
    Assert.Empty(model.Items)
  End Function

  <Fact>
  Public Async Function FailingCommandIsRolledBackAndNotKept() As Task
    Dim items As New List(Of String)
    Dim command As New AppendCommand(items, "a") With {.FailWith = New InvalidOperationException("disk full")}
    ' The original exception comes back wrapped in CommandException, with the single code
    ' UnknownErrorOccurredWhileExecuting and the original exception as InnerException.
    Dim ex = Assert.Throws(Of AbstractUndoableCommand.CommandException)(Sub() command.Execute())
    Assert.Equal(AbstractUndoableCommand.ErrorCodes.UnknownErrorOccurredWhileExecuting, Assert.Single(ex.Errors))
    Assert.IsType(Of InvalidOperationException)(ex.InnerException)
    ' Empty list and NotExecuted status show the append was rolled back and the command did not
    ' count as run.
    Assert.Empty(items)
    Assert.Equal(AbstractUndoableCommand.CommandStatus.NotExecuted, command.Status)
    ' The async form, called as here, reports the same failure through a result object instead of
    ' throwing, and names the command "Append a".
    Dim result = Await command.ExecuteAsync(Nothing, CancellationToken.None, True)
    Assert.False(result.Success)
    Assert.Equal("Append a", result.CommandName)
    Assert.Empty(items)
  End Function

  ' A cancellation raised inside the command is rolled back and passed on, never reported as success.
  <Fact>
  Public Async Function CancellationInsideTheCommandIsPassedOn() As Task
    Dim items As New List(Of String)
    Dim command As New AppendCommand(items, "a") With {.FailWith = New OperationCanceledException()}
    ' Unlike other failures, OperationCanceledException comes out of Execute unwrapped rather than
    ' as a CommandException.
    Assert.Throws(Of OperationCanceledException)(Sub() command.Execute())
    Assert.Empty(items)
    Dim result = Await command.ExecuteAsync(Nothing, CancellationToken.None, True)
    Assert.False(result.Success)
    Assert.True(result.Cancelled)
  End Function

  ' An undo cancelled before it starts leaves the command executed, not busy.
  <Fact>
  Public Sub UndoCancelledBeforeItStartsKeepsTheStatus()
    Dim command As New AppendCommand(New List(Of String), "a")
    command.Execute()
    ' The token is cancelled from the start, so Undo throws before doing any work, and the command
    ' stays Executed with the value still in its list.
    Assert.Throws(Of OperationCanceledException)(Sub() command.Undo(New CancellationToken(True)))
    Assert.Equal(AbstractUndoableCommand.CommandStatus.Executed, command.Status)
  End Sub

  ' Cancel pressed while the first command runs rolls it back and gives the inputs back.
  <Fact>
  Public Async Function CancelWhileExecutingGivesTheInputsBack() As Task
    Dim gate As New ManualResetEventSlim()
    Dim model As New AppendViewModel With {.Input = "a", .Hold = gate}
    Dim running = model.ApplyAction()
    ' Polls for up to 500 × 10 ms, about five seconds, until the stop button is enabled, which
    ' shows the command has started and is waiting on the gate.
    For i = 1 To 500
      If model.IsStopButtonEnabled Then Exit For
      Await Task.Delay(10)
    Next
    Await model.CancelAction()
    ' The gate must open before awaiting the run. Otherwise InternalExecute would wait on Hold
    ' forever and the await at the next line would never finish.
    gate.Set()
    Dim result = Await running
    ' The command saw the token only after the gate opened. The result is still Cancelled, the
    ' inputs are enabled again, and the appended "a" was rolled back.
    Assert.True(result.Cancelled)
    Assert.True(model.AreInputsEnabled)
    Assert.Empty(model.Items)
  End Function

  <Fact>
  Public Sub CommandRefusesInvalidInputAndWrongOrder()
    Dim items As New List(Of String)
    Dim invalid As New AppendCommand(items, "")
    ' An empty value is refused before running: CanExecute is false, Execute throws, and the
    ' status stays NotExecuted.
    Assert.False(invalid.CanExecute)
    Assert.Equal(AbstractUndoableCommand.ErrorCodes.InvalidValue, invalid.GetErrorCode())
    Assert.Throws(Of AbstractUndoableCommand.CommandException)(Sub() invalid.Execute())
    Assert.Equal(AbstractUndoableCommand.CommandStatus.NotExecuted, invalid.Status)

    Dim command As New AppendCommand(items, "a")
    ' Undo is refused before the command has run, with the single code NotExecuted.
    Assert.Equal(AbstractUndoableCommand.ErrorCodes.NotExecuted, Assert.Single(command.GetUndoErrorCodes()))
    command.Execute()
    Assert.Equal(AbstractUndoableCommand.ErrorCodes.AlreadyExecuted, command.GetErrorCode())
    Assert.False(command.CanRedo)
    ' A second Execute on an executed command throws with AlreadyExecuted and does not append
    ' again, so items still holds one "a".
    Dim ex = Assert.Throws(Of AbstractUndoableCommand.CommandException)(Sub() command.Execute())
    Assert.Contains(AbstractUndoableCommand.ErrorCodes.AlreadyExecuted, ex.Errors)
    Assert.Equal({"a"}, items)
  End Sub

  <Fact>
  Public Sub ActionRunsWithItsArgumentsAndTheLatestParent()
    Dim seen As New List(Of String)
    ' The delegate joins the fixed item and new value with the name of the control passed at each
    ' call.
    Dim action As New Commands.ActionInstance(Of String, Integer)(
      Sub(args) seen.Add(args.Item & args.NewValue & args.ParentControl.Name),
      New Commands.InputParameters(Of String, Integer)("ring", 5, False))
    action.Invoke(New Control With {.Name = "grid1"})
    action.Invoke(New Control With {.Name = "grid2"})
    ' The results "ring5grid1" then "ring5grid2" show that the item and value stay fixed while the
    ' parent comes from each Invoke.
    Assert.Equal({"ring5grid1", "ring5grid2"}, seen)
  End Sub

#End Region

#Region "Notifications"

  Private Shared Sub PumpUntil(done As Func(Of Boolean))
    ' Pumps this thread's Windows message queue every 10 ms until the condition holds or 5000 ms
    ' pass. It does not fail on timeout, so the caller's assert reports a timeout.
    Dim watch = Stopwatch.StartNew()
    While Not done() AndAlso watch.ElapsedMilliseconds < 5000
      Application.DoEvents()
      Thread.Sleep(10)
    End While
  End Sub

  <Fact>
  Public Sub NotificationsShowAutoHideAndClear()
    ' Manual start position keeps the owner at the given bounds: left 100, width 800.
    Using owner As New Form With {.StartPosition = FormStartPosition.Manual, .Bounds = New Drawing.Rectangle(100, 100, 800, 600)}
      owner.Show()
      NotificationManager.DisplaySingleFaddingNotification("Saved", "Project saved", owner)
      Dim fading = Application.OpenForms.OfType(Of FaddingNotification)().Single()
      Assert.Equal("Saved", fading.Text)
      ' The notification sits 25 pixels in from the owner's right edge. For example, a width of
      ' 300 gives 100 + 800 − 300 − 25 = 575.
      Assert.Equal(owner.Left + owner.Width - fading.Width - 25, fading.Left)

      NotificationManager.AutoHideFaddingNotification("Saved", "Gone soon", 50, owner)
      ' Showing a new fading notification disposes the one already shown, and exactly one stays
      ' open.
      Assert.True(fading.IsDisposed)
      Dim autoHiding = Application.OpenForms.OfType(Of FaddingNotification)().Single()
      ' The auto-hiding notification is disposed only while the message queue is pumped, so a
      ' plain wait would not see it close.
      PumpUntil(Function() autoHiding.IsDisposed)
      Assert.True(autoHiding.IsDisposed)

      NotificationManager.DisplayNotificationControl("Hello", owner)
      Dim notice = owner.Controls.OfType(Of NotificationControl2)().Single()
      ' The control is placed inside the owner, 30 pixels above the bottom of the client area.
      Assert.Equal(owner.ClientSize.Height - notice.Height - 30, notice.Top)
      NotificationManager.ClearAllNotifications()
      ' ClearAllNotifications both disposes the control and removes it from the owner's Controls.
      Assert.True(notice.IsDisposed)
      Assert.Empty(owner.Controls)
    End Using
  End Sub

#End Region

#Region "SVG stamps"

  ''' <summary>
  ''' A 10 by 10 document with a red circle filling its whole box and no stroke.
  ''' </summary>
  Private Const RED_CIRCLE As String = "<svg xmlns=""http://www.w3.org/2000/svg"" width=""10"" height=""10"" viewBox=""0 0 10 10""><circle cx=""5"" cy=""5"" r=""5"" fill=""#FF0000"" stroke=""none""/></svg>"
  ''' <summary>
  ''' A square from 1 to 9 with no fill and a green stroke, and no width or height attributes.
  ''' </summary>
  Private Const OUTLINE As String = "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 10 10""><rect x=""1"" y=""1"" width=""8"" height=""8"" fill=""none"" stroke=""#00FF00""/></svg>"

  ''' <summary>
  ''' Arguments come in pairs: an entry name followed by that entry's text.
  ''' </summary>
  Private Shared Function ZipOf(ParamArray entries As String()) As Byte()
    Using buffer As New IO.MemoryStream()
      ' leaveOpen is True so disposing the archive writes its directory into the buffer without
      ' closing it. That lets ToArray, after this block, read the finished archive.
      Using zip As New IO.Compression.ZipArchive(buffer, IO.Compression.ZipArchiveMode.Create, True)
        For i = 0 To entries.Length - 1 Step 2
          Using writer As New IO.StreamWriter(zip.CreateEntry(entries(i)).Open())
            writer.Write(entries(i + 1))
          End Using
        Next
      End Using
      Return buffer.ToArray()
    End Using
  End Function

  <Fact>
  Public Sub StampsLoadFromZipRecolourDrawAndExport()
    Dim stamps = SVGFactory.LoadSVGsFromZIP(ZipOf("circle.svg", RED_CIRCLE, "readme.txt", "not a stamp", "box.svg", OUTLINE))
    ' Only the two .svg entries become stamps, and the text entry is skipped. The circle comes
    ' first, in archive order.
    Assert.Equal(2, stamps.Count)
    Using bmp = stamps(0).DrawBitmap(Color.Blue, 32)
      ' Drawn recoloured at 32 pixels, the centre (16,16) is blue, while the corner lies outside
      ' the circle and stays transparent.
      Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(16, 16).ToArgb())
      Assert.Equal(0, bmp.GetPixel(0, 0).A)
    End Using
    ' Rebuilding from the stamp's XMLString keeps the circle element.
    Dim again = SVGFactory.FromXmlString(stamps(0).XMLString)
    Assert.Contains("circle", again.XMLString)
    again.DefaultSize = New Size(20, 20)
    Using bmp As New Bitmap(40, 40), g = Graphics.FromImage(bmp)
      ' Drawing without a colour uses DefaultSize and the document's own red fill.
      again.Draw(g, New Point(20, 20))
      Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(20, 20).ToArgb())
    End Using
  End Sub

  <Fact>
  Public Sub RecolourKeepsUnpaintedPartsAndTheFullColourDocument()
    Dim box = SVGFactory.FromXmlString(OUTLINE)
    Using bmp = box.DrawBitmap(Color.Blue, 45)
      ' The rectangle has no fill, so its centre stays transparent even when recoloured.
      Assert.Equal(0, bmp.GetPixel(22, 22).A)
      ' At 45 pixels the scale is 4.5 per unit. The top edge at y = 1 with stroke width 1 covers y
      ' 2.25 to 6.75, so pixel row 6 is on the stroke.
      Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(22, 6).ToArgb())
    End Using
    Dim circle = SVGFactory.FromXmlString(RED_CIRCLE)
    Using bmp As New Bitmap(40, 40), g = Graphics.FromImage(bmp)
      ' Size 0 draws nothing, so the pixel stays transparent. The call with size 20 paints it
      ' blue.
      circle.Draw(g, New Point(20, 20), Color.Blue, 0)
      Assert.Equal(0, bmp.GetPixel(20, 20).A)
      circle.Draw(g, New Point(20, 20), Color.Blue, 20)
      Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(20, 20).ToArgb())
      circle.DefaultSize = New Size(20, 20)
      ' The red over the blue shows recolouring did not replace the full-colour document.
      circle.Draw(g, New Point(20, 20))
      Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(20, 20).ToArgb())
    End Using
  End Sub

  <Fact>
  Public Sub FolderScanTakesSubfoldersFirstAndSkipsWhatItCannotRead()
    ' A GUID-named temporary folder keeps runs apart.
    Dim root = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    Try
      IO.Directory.CreateDirectory(IO.Path.Combine(root, "sub"))
      IO.File.WriteAllText(IO.Path.Combine(root, "a.svg"), OUTLINE)
      IO.File.WriteAllText(IO.Path.Combine(root, "b.SVG"), OUTLINE)
      IO.File.WriteAllText(IO.Path.Combine(root, "broken.svg"), "<svg")
      IO.File.WriteAllText(IO.Path.Combine(root, "broken.zip"), "not a zip")
      IO.File.WriteAllBytes(IO.Path.Combine(root, "sub", "c.zip"), ZipOf("c.svg", RED_CIRCLE))
      ' Of the two copies of OUTLINE only one comes back, and the broken .svg and .zip add nothing
      ' and throw nothing.
      Dim stamps = SVGFactory.LoadSVGFilesFromFolder(root, False)
      Assert.Equal(2, stamps.Count)
      ' The circle from the subfolder's archive comes before the rectangle from the top folder.
      Assert.Contains("circle", stamps(0).XMLString)
      Assert.Contains("rect", stamps(1).XMLString)
      ' A folder that does not exist throws an IOException or a subtype, which ThrowsAny accepts.
      Assert.ThrowsAny(Of IO.IOException)(Sub() SVGFactory.LoadSVGFilesFromFolder(IO.Path.Combine(root, "missing"), False))
      Dim seeded = IO.Path.Combine(root, "stamps")
      ' With True, the missing folder is created and SVGIcons.zip is written into it, so stamps
      ' come back from an empty start.
      Assert.NotEmpty(SVGFactory.LoadSVGFilesFromFolder(seeded, True))
      Assert.True(IO.File.Exists(IO.Path.Combine(seeded, "SVGIcons.zip")))
      Assert.False(SVGStamp.DefaultStamp().IsEmpty)
    Finally
      ' Deletes the whole tree even when an assert fails.
      IO.Directory.Delete(root, True)
    End Try
  End Sub

  ' The folder scan reads an archive that another reader holds open, which allows no
  ' writer.
  <Fact>
  Public Sub FolderScanReadsArchiveOpenForReading()
    Dim root = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Dim zip = IO.Path.Combine(root, "c.zip")
    IO.File.WriteAllBytes(zip, ZipOf("c.svg", RED_CIRCLE))
    ' OpenRead holds the file with read access and shares only reading. The scan succeeds only if
    ' it opens the archive for reading alone.
    Using IO.File.OpenRead(zip)
      Assert.Single(SVGFactory.LoadSVGFilesFromFolder(root, False))
    End Using
  End Sub

#End Region

End Class

''' <summary>
''' Same xUnit collection as the other classes, so these tests run serially with them.
''' </summary>
<Collection("Licensed")>
Public Class ProjectTreeTests

  <Fact>
  Public Sub TreeShowsRingsAndMeshesWithTextStatusAndState()
    Dim root As New ProjectTreeRoot("Project")
    ' The scenario's text is its Id.
    Dim scenario As New ScenarioTreeNode With {.Id = "Stope 1"}
    Dim rings As New RingCollectionTreeNode
    Dim meshes As New MeshCollectionTreeNode("Meshes", MeshCollectionTreeNode.MeshCollectionType.UserCreated)
    root.AddNode(scenario)
    scenario.AddNode(rings)
    scenario.AddNode(meshes)
    Dim ring As New Common.Core.Ring("R1")
    ' With the True flag the node starts with no status. With False and no object, the test below
    ' shows a warning status.
    Dim ringNode As New GenericProjectTreeNode(Of Common.Core.Ring)("Ring", ring, True)
    rings.AddNode(ringNode)
    rings.AddNode(New GenericProjectTreeNode(Of Common.Core.Ring)("Ring", New Common.Core.Ring("R2"), True))

    Assert.Equal("Stope 1", scenario.Text)
    ' The collection text counts its child nodes.
    Assert.Equal("2 Rings", rings.Text)
    ' Node text joins the label and the object's ID as "label - ID".
    Assert.Equal("Ring - R1", ringNode.Text)
    Assert.Equal(AbstractProjectTreeNode.StatusTypes.NoStatus, ringNode.Status)
    Assert.Equal(AbstractProjectTreeNode.StatusTypes.NoStatus, meshes.Status)
    Dim rig As New DrillRigTreeNode("Rig", New Common.Core.DrillRig With {.Name = "Rig A"})
    scenario.AddNode(rig)
    Assert.Equal("Rig - Rig A", rig.Text)
    ' Nodes start disabled and unselectable. SetEnabled(True) on the scenario then reaches
    ' children added before the call.
    Assert.False(rings.Enabled)
    Assert.False(rig.AllowSelect)
    scenario.SetEnabled(True)
    Assert.True(rings.Enabled)
    Assert.True(rig.AllowSelect)

    Dim changed As New List(Of AbstractProjectTreeNode)
    ' Change events bubble up to the root.
    AddHandler root.TreeNodeContentsChanged, Sub(node) changed.Add(node)
    ring.ID = "R9"
    Assert.Equal("Ring - R9", ringNode.Text)
    ' Renaming the ring refreshes its node text and raises exactly one event, carrying that node.
    Assert.Equal({ringNode}, changed)
  End Sub

  <Fact>
  Public Sub NodeWithoutObjectWarnsAndReplacedObjectIsNoLongerFollowed()
    Dim root As New ProjectTreeRoot("Project")
    Dim node As New GenericProjectTreeNode(Of Common.Core.Ring)("Ring", Nothing, False)
    root.AddNode(node)
    ' A node with no object shows a warning, just its label, and cannot be selected.
    Assert.Equal(AbstractProjectTreeNode.StatusTypes.WarningStatus, node.Status)
    Assert.Equal("Ring", node.Text)
    Assert.False(node.AllowSelect)

    Dim first As New Common.Core.Ring("R1")
    Dim second As New Common.Core.Ring("R2")
    node.BlastObject = first
    ' The same object is assigned twice, and the count of 1 below shows it is still followed only
    ' once.
    node.BlastObject = first
    Dim changed As Integer
    ' The handler is added after both assignments, so they are not counted.
    AddHandler root.TreeNodeContentsChanged, Sub(n) changed += 1
    first.ID = "R3"
    Assert.Equal(1, changed)
    node.BlastObject = second
    first.ID = "R4"
    ' The count goes from 1 to 3 across the reassignment and the later rename of the first ring.
    Assert.Equal(3, changed)
    ' A blank label drops the " - " joint, leaving only the ID.
    Assert.Equal("R2", New GenericProjectTreeNode(Of Common.Core.Ring)(" ", second, True).Text)
  End Sub

  ' A rig's ID is its Name, and renaming it is reported to the tree.
  <Fact>
  Public Sub RenamedRigIsReportedToTheTree()
    Dim root As New ProjectTreeRoot("Project")
    Dim rig As New Common.Core.DrillRig With {.Name = "Rig A"}
    Dim node As New DrillRigTreeNode("Rig", rig)
    root.AddNode(node)
    Dim changed As New List(Of AbstractProjectTreeNode)
    AddHandler root.TreeNodeContentsChanged, Sub(n) changed.Add(n)
    rig.ID = "Rig B"
    ' The rename raises exactly one event, naming this node.
    Assert.Equal({node}, changed)
  End Sub

  ' The root, comparison and mesh-collection nodes show the text they are made with.
  <Fact>
  Public Sub RootComparisonAndMeshNodesShowTheirText()
    Dim root As New ProjectTreeRoot("Stope A")
    Dim comparisons As New ComparisonProjectTreeNode("Comparisons")
    Dim voids As New MeshCollectionTreeNode("Voids", MeshCollectionTreeNode.MeshCollectionType.Void)
    root.AddNode(comparisons)
    root.AddNode(voids)
    ' Each of these nodes shows the exact text it was made with.
    Assert.Equal({"Stope A", "Comparisons", "Voids"}, {root.Text, comparisons.Text, voids.Text})
    Assert.Equal(MeshCollectionTreeNode.MeshCollectionType.Void, voids.Type)
  End Sub

  <Fact>
  Public Sub StateFollowsTheParentAndUnchangedStateIsNotReported()
    Dim rings As New RingCollectionTreeNode
    Assert.False(rings.Enabled)
    ' A collection outside any tree starts disabled and shows a count of zero.
    Assert.Equal("0 Rings", rings.Text)
    Dim root As New ProjectTreeRoot("Project")
    Dim scenario As New ScenarioTreeNode
    root.AddNode(scenario)
    Dim changed As Integer
    AddHandler root.TreeNodeContentsChanged, Sub(n) changed += 1
    scenario.SetEnabled(False)
    ' The scenario already starts disabled, so disabling it raises nothing.
    Assert.Equal(0, changed)
    scenario.SetEnabled(True)
    ' The real change raises exactly one event.
    Assert.Equal(1, changed)
  End Sub

End Class

''' <summary>
''' Same xUnit collection as the other classes, so these tests run serially with them.
''' </summary>
<Collection("Licensed")>
Public Class CoordinatesTests

  ' The viewing plane x = 10 looks along +x: u runs along world y, v along world z. One unit is two
  ' pixels, screen y grows downwards and the plane's origin sits at pixel (100, 300).
  Private ReadOnly viewing As New CoordinatePlane3(New Point3(10, 20, 5), New Vector3(0, 1, 0), New Vector3(0, 0, 1))
  ''' <summary>
  ''' The ground plane is the world XY plane at the origin, so local coordinates equal world
  ''' coordinates.
  ''' </summary>
  Private ReadOnly ground As New CoordinatePlane3(New Point3(0, 0, 0), New Vector3(1, 0, 0), New Vector3(0, 1, 0))
  ''' <summary>
  ''' Screen x = 2u + 100 and screen y = −2v + 300.
  ''' </summary>
  Private ReadOnly viewport As New Viewport With {.Matrix = New Drawing.Drawing2D.Matrix(2, 0, 0, -2, 100, 300)}

  Private Shared Sub AssertPoint(x As Double, y As Double, z As Double, p As Point3)
    Assert.Equal(x, p.x, 6)
    Assert.Equal(y, p.y, 6)
    Assert.Equal(z, p.z, 6)
  End Sub

  <Fact>
  Public Sub PointsGoFromWorldAndLocalToScreenAndBack()
    ' (3,22,8) minus the plane origin (10,20,5) is (−7,2,3). That gives u = 2 and v = 3, so the
    ' screen point is 2·2 + 100 = 104 and −2·3 + 300 = 294.
    Dim screen = WorldCoordinates.Project_To_Screen(New Point3(3, 22, 8), viewing, viewport)
    Assert.Equal(New PointF(104, 294), screen)
    Assert.Equal(screen, LocalCoordinates.Project_To_Screen(New Point3(3, 22, 8), ground, viewing, viewport))
    ' Going back from the screen lands on the plane x = 10. The original depth of 3 is lost.
    AssertPoint(10, 22, 8, ScreenCoordinates.To_World(viewport, viewing, screen))
    AssertPoint(10, 22, 8, ScreenCoordinates.To_Local(viewport, viewing, ground, screen))
    ' Viewing coordinates are (u, v, 0) = (2, 3, 0).
    AssertPoint(2, 3, 0, ScreenCoordinates.To_ViewingCoordinates(viewport, screen))
  End Sub

  <Fact>
  Public Sub MissingInputsGiveNaNNothingOrThrowByMethod()
    ' A missing input gives NaN, Nothing or an exception depending on the method. Each assert pins
    ' down one method's way.
    Assert.True(Single.IsNaN(WorldCoordinates.Project_To_Screen(CType(Nothing, Point3), viewing, viewport).X))
    Assert.True(Single.IsNaN(LocalCoordinates.Project_To_Screen(New Point3(0, 0, 0), ground, viewing, Nothing).Y))
    Assert.Null(WorldCoordinates.Project_To_Screen(New Polyline(New List(Of Point3)), viewing, Nothing))
    Assert.Null(ScreenCoordinates.To_ViewingCoordinates(New Viewport, New PointF(1, 2)))
    Assert.True(Double.IsNaN(ScreenCoordinates.To_World(Nothing, viewing, New PointF(1, 2)).x))
    ' With no viewport, the screen point comes back unchanged.
    Assert.Equal(New PointF(1, 2), ScreenCoordinates.To_Viewing_Plane(Nothing, New PointF(1, 2)))
    Assert.Throws(Of ArgumentNullException)(Function() ViewingCoordinates.To_World(CType(Nothing, Frame), New Point3(0, 0, 0)))
  End Sub

  <Fact>
  Public Sub ScreenVectorsDropTheViewportOffset()
    ' Passing two screen points gives a vector, so the viewport offset cancels. (110,290) −
    ' (100,300) = (10,−10) pixels, which divided by (2,−2) gives u = 5, v = 5, or world y = 5 and
    ' z = 5.
    Dim local = ScreenCoordinates.To_Local(viewport, viewing, ground, New PointF(110, 290), New PointF(100, 300))
    Assert.Equal(0, local.x, 6)
    Assert.Equal(5, local.y, 6)
    Assert.Equal(5, local.z, 6)
  End Sub

End Class
