Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.FileSystem
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Host

''' <summary>File pickers, file explorer, embedded explorer/picker and the drop zone, on a temp folder tree.</summary>
Public Class FileTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own uniquely named temp tree. xUnit builds a new instance for each
    ''' test, so tests never share files.
    ''' </summary>
    Private ReadOnly _root As String
    ''' <summary>
    ''' Holds the pointer position at construction so Dispose can put it back after tests move the
    ''' real cursor.
    ''' </summary>
    Private ReadOnly _cursor As Point = Cursor.Position

    Public Sub New()
        ' The tree holds one folder and two files, so a sorted listing reads a.txt, b.log, sub.
        _root = Path.Combine(Path.GetTempPath(), "filetests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(_root, "sub"))
        File.WriteAllText(Path.Combine(_root, "a.txt"), "a")
        File.WriteAllText(Path.Combine(_root, "b.log"), "b")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cursor.Position = _cursor   ' other tests read the real pointer on every frame
        Try
            ' Deletes recursively. Only an IOException is swallowed, so a file still held open
            ' does not fail the test.
            Directory.Delete(_root, True)
        Catch ex As IOException
        End Try
    End Sub

    Private Function P(ParamArray parts As String()) As String
        ' Joins the temp root with the given parts; P("sub", "a.txt") gives the root's sub\a.txt
        ' path.
        Return Path.Combine({_root}.Concat(parts).ToArray())
    End Function

    ' ---- helpers: reach what a Show... call put into its float, drive it as the user would, let it settle ----

    Private Shared Function Floats(w As TestWindow) As IEnumerable(Of DRAVOLIOFloatLifecycleRecord)
        ' Uses reflection to read the window's private root host, then returns every float record
        ' in its runtime state, open or closed.
        Dim field = GetType(DRAVOLIOApplicationWindow).GetField("_rootHost", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return DirectCast(field.GetValue(w.Window), DRAVOLIOSkiaRootHost).FloatRuntimeCore.Host.State.Records
    End Function

    Private Shared Function InFloat(Of T As Class)(w As TestWindow, handle As DRAVOLIOApplicationSurfaceHandle) As T
        ' Single throws when no record, or more than one, matches the handle's float handle, which
        ' fails the test at once.
        Dim record = Floats(w).Single(Function(r) r.Handle Is handle.FloatHandleCore)
        Dim content = DirectCast(record.ResolvedRequest.Request.Content, DRAVOLIOFloatControlsContent)
        ' Expects exactly one control of type T in the float's layer snapshot; none or several
        ' throws.
        Return content.Layer.GetSnapshot().OfType(Of T)().Single()
    End Function

    Private Shared Function OpenOwners(w As TestWindow) As List(Of String)
        ' Gives the owner keys of the floats still open. Tests check these keys to see whether a
        ' menu, question or warning is showing.
        Return Floats(w).Where(Function(r) r.Handle.IsOpen).Select(Function(r) r.Handle.OwnerKey).ToList()
    End Function

    Private Shared Sub Settle(Optional ms As Integer = 500)
        ' Pumps the message loop for ms milliseconds (500 by default) in 10 ms steps, so frames,
        ' timers and closing floats get to run.
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub


    ''' <summary>Raises the surface control's own input handlers, as WinForms does for a key press or a click.</summary>
    Private Shared Sub Raise(w As TestWindow, onName As String, e As EventArgs)
        TestWindow.RaiseOnSurface(w.Form, onName, e)
        ' The short settle lets the window handle each event before the next one is raised.
        Settle(150)
    End Sub

    ''' <summary>Presses keys with the real pointer parked off the window, so the per-frame pointer sync leaves menus alone.</summary>
    Private Shared Sub Press(w As TestWindow, ParamArray pressed As Keys())
        ' Parks the pointer in the primary screen's bottom-right corner.
        Cursor.Position = New Point(Screen.PrimaryScreen.Bounds.Right - 1, Screen.PrimaryScreen.Bounds.Bottom - 1)
        ' Gives a frame time to read the new pointer position before any key arrives.
        Settle(150)
        For Each k In pressed
            ' Each key gets a down and an up event in turn; the longer settle comes only after the
            ' whole sequence.
            Raise(w, "OnKeyDown", New KeyEventArgs(k))
            Raise(w, "OnKeyUp", New KeyEventArgs(k))
        Next
        Settle()
    End Sub

    Private Shared Sub Click(w As TestWindow, x As Single, y As Single, Optional button As MouseButtons = MouseButtons.Left)
        ' Moves the real cursor onto the target point so the per-frame pointer sync agrees with
        ' the raised mouse events.
        Cursor.Position = TestWindow.FindSurface(w.Form).PointToScreen(New Point(CInt(x), CInt(y)))
        Raise(w, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, CInt(x), CInt(y), 0))
        ' A move, then a down and an up with a click count of 1, in that order, as a real click
        ' produces.
        Raise(w, "OnMouseDown", New MouseEventArgs(button, 1, CInt(x), CInt(y), 0))
        Raise(w, "OnMouseUp", New MouseEventArgs(button, 1, CInt(x), CInt(y), 0))
        Settle()
    End Sub

    ''' <summary>Clicks the middle of a list's row, placed by the rows area and row height of the list's last paint.</summary>
    Private Shared Sub ClickRow(w As TestWindow, list As DRAVOLIOListView, index As Integer, Optional button As MouseButtons = MouseButtons.Left)
        ' Reads the rows rectangle and row height from private state left by the last paint, so
        ' the list must have painted before this is called.
        Dim rows = DirectCast(DataTests.MemberOf(list, "_lastRowsViewportPx"), SKRect)
        Dim height = CSng(DataTests.MemberOf(DataTests.MemberOf(list, "_lastLayoutPlan"), "RowHeightPx"))
        ' Aims 60 pixels in from the left, at the middle of the row. With a row height of 24,
        ' index 2 gives rows.Top + 60.
        Click(w, rows.Left + 60, rows.Top + height * (index + 0.5F), button)
    End Sub

    ''' <summary>Clicks one of the picker's footer buttons ("_primaryButton" is Select or Save, "_cancelButton" Cancel).</summary>
    Private Shared Sub ClickButton(w As TestWindow, picker As DRAVOLIOFilePickerControl, name As String)
        ' Takes the private button field and asks the window geometry for its hit bounds, then
        ' clicks their centre.
        Dim bounds = w.Window.Geometry.ControlHitBoundsLogical(DirectCast(DataTests.MemberOf(picker, name), ZenleNor.Controls.DRAVOLIOControlBase))
        Click(w, bounds.MidX, bounds.MidY)
    End Sub

    Private Shared Function Index(picker As DRAVOLIOFilePickerControl, fullPath As String) As Integer
        Dim items = picker.Browser.Items
        For i = 0 To items.Count - 1
            ' Matches on FullPath and gives -1 when the path is absent or hidden by the filter;
            ' one test relies on that -1.
            If items(i).FullPath = fullPath Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Right-clicks the row showing name on the surface.</summary>
    Private Shared Sub RightClickRow(w As TestWindow, explorer As DRAVOLIOFileExplorerView, name As String)
        ' Finds the row by comparing each Tag with the item object that Child returns, not by
        ' comparing text.
        ClickRow(w, explorer.ListView, explorer.ListView.Items.ToList().FindIndex(Function(i) i.Tag Is Child(explorer, name)), MouseButtons.Right)
    End Sub

    Private Shared Function Names(explorer As DRAVOLIOFileExplorerView) As List(Of String)
        ' Skips rows without an explorer item and sorts the names, so assertions do not depend on
        ' the list's display order.
        Return explorer.ListView.Items.Select(Function(i) TryCast(i.Tag, DRAVOLIOFileExplorerItem)).Where(Function(i) i IsNot Nothing).Select(Function(i) i.Name).OrderBy(Function(n) n).ToList()
    End Function

    Private Shared Sub Type(w As TestWindow, text As String)
        For Each c In text
            ' Each character is sent only as a key press, with no key down or up, which is enough
            ' to type into an editor.
            Raise(w, "OnKeyPress", New KeyPressEventArgs(c))
        Next
    End Sub

    ''' <summary>Right-clicks the empty space below the rows on the surface.</summary>
    Private Shared Sub RightClickEmptySpace(w As TestWindow, explorer As DRAVOLIOFileExplorerView)
        ' Count + 1 aims one row past the end. With 3 rows of height 24, y is rows.Top + 108,
        ' below the last row, which ends at +72.
        ClickRow(w, explorer.ListView, explorer.ListView.Items.Count + 1, MouseButtons.Right)
    End Sub

    ''' <summary>Picks the n-th enabled entry (0 = Open) of the context menu that is open.</summary>
    Private Shared Sub MenuEntry(w As TestWindow, n As Integer)
        ' Home first makes the count start at the top entry; n = 3 sends Home, Down, Down, Down,
        ' Enter. The tests use 3 to copy, 2 to cut, 5 to rename and 6 to delete on a file's menu,
        ' and 0 to paste on the empty-space menu.
        Press(w, {Keys.Home}.Concat(Enumerable.Repeat(Keys.Down, n)).Concat({Keys.Enter}).ToArray())
    End Sub

    Private Shared Function Child(explorer As DRAVOLIOFileExplorerView, name As String) As DRAVOLIOFileExplorerItem
        ' Throws if the name is missing or appears twice, so a wrong listing fails here.
        Return explorer.ListView.Items.Select(Function(i) TryCast(i.Tag, DRAVOLIOFileExplorerItem)).Single(Function(i) i IsNot Nothing AndAlso i.Name = name)
    End Function

    Private Function RootItem() As DRAVOLIOFileExplorerItem
        ' Builds a folder item whose FullPath is the temp root, as the starting root for
        ' explorers.
        Return New DRAVOLIOFileExplorerItem("root", DRAVOLIOFileExplorerItemKind.Folder) With {.FullPath = _root}
    End Function

    ' ---- open-file picker ----

    <Fact>
    Public Sub OpenFilePickerReturnsTheChosenFileThroughOnAccepted()
        Using w As New TestWindow()
            Dim accepted As DRAVOLIOFilePickerResult = Nothing
            ' The *.txt filter leaves a.txt listed; onAccepted keeps the result for the assertion.
            Dim handle = w.Window.Services.FilePicker.ShowOpenFile(initialPath:=_root, filter:="*.txt",
                                                                  onAccepted:=Sub(r) accepted = r)
            Settle()
            Dim picker = InFloat(Of DRAVOLIOFilePickerControl)(w, handle)
            Assert.Equal(_root, picker.CurrentPath)
            ' The private _list inside the browser is what ClickRow needs to place the row.
            ClickRow(w, DirectCast(DataTests.MemberOf(picker.Browser, "_list"), DRAVOLIOListView), Index(picker, P("a.txt")))
            ClickButton(w, picker, "_primaryButton")

            ' The ?. makes a missing result fail the comparison instead of throwing a
            ' NullReferenceException.
            Assert.Equal(P("a.txt"), accepted?.SelectedPath)
            ' Accepting also closes the picker.
            Assert.False(w.Window.Services.FilePicker.IsOpen(handle))
        End Using
    End Sub

    ' ---- save-file picker with overwrite confirmation ----

    <Fact>
    Public Sub SaveFilePickerAsksBeforeReplacingAnExistingFile()
        Using w As New TestWindow()
            Dim accepted As DRAVOLIOFilePickerResult = Nothing
            Dim handle = w.Window.Services.FilePicker.ShowSaveFile(initialPath:=_root, fileName:="a.txt",
                                                                  onAccepted:=Sub(r) accepted = r)
            Settle()
            ' a.txt already exists, so Save raises a question instead of accepting.
            ClickButton(w, InFloat(Of DRAVOLIOFilePickerControl)(w, handle), "_primaryButton")
            Assert.Null(accepted)
            ' The question is a float of its own, found by the owner-key suffix.
            Assert.Contains(OpenOwners(w), Function(o) o.EndsWith(".Overwrite.Confirm"))

            Press(w, Keys.Enter)  ' Yes, the question's default answer

            Assert.Equal(P("a.txt"), accepted?.SelectedPath)
            Assert.False(w.Window.Services.FilePicker.IsOpen(handle))
        End Using
    End Sub

    ' ---- folder, drive and mixed-target pickers ----

    <Fact>
    Public Sub FolderDriveAndTargetPickersReturnWhatWasChosen()
        Using w As New TestWindow()
            Dim picks As New List(Of DRAVOLIOFilePickerResult)
            Dim fp = w.Window.Services.FilePicker

            Dim folder = fp.ShowPickFolder(initialPath:=_root, onAccepted:=Sub(r) picks.Add(r))
            Settle()
            Dim picker = InFloat(Of DRAVOLIOFilePickerControl)(w, folder)
            ' Selecting a file in a folder picker turns CanAccept off.
            picker.Browser.SelectOnly(Index(picker, P("a.txt")))   ' a file is not a folder: refused
            Assert.False(picker.CanAccept)
            picker.Browser.SelectOnly(Index(picker, P("sub")))
            picker.AcceptSelection()
            Settle()

            Dim drive = fp.ShowPickDrive(onAccepted:=Sub(r) picks.Add(r))
            Settle()
            picker = InFloat(Of DRAVOLIOFilePickerControl)(w, drive)
            ' The drive picker lists the file-system root as "/", and that is also the path it
            ' returns.
            picker.Browser.SelectOnly(Index(picker, "/"))
            picker.AcceptSelection()
            Settle()

            ' The flags allow both files and folders, and multi-select lets both rows stay chosen.
            Dim targets = fp.ShowPickTargets("targets", DRAVOLIOFileSystemSelectionKinds.FileItem Or DRAVOLIOFileSystemSelectionKinds.Folder,
                                             initialPath:=_root, allowMultiSelect:=True, onAccepted:=Sub(r) picks.Add(r))
            Settle()
            picker = InFloat(Of DRAVOLIOFilePickerControl)(w, targets)
            picker.Browser.ToggleSelection(Index(picker, P("sub")))
            picker.Browser.ToggleSelection(Index(picker, P("b.log")))
            picker.AcceptSelection()
            Settle()

            Assert.Equal(3, picks.Count)
            Assert.Equal(P("sub"), picks(0).SelectedPath)
            Assert.Equal("/", picks(1).SelectedPath)
            ' The order of SelectedPaths is not fixed by the test, so both sides are sorted.
            Assert.Equal({P("b.log"), P("sub")}, picks(2).SelectedPaths.OrderBy(Function(s) s).ToArray())
        End Using
    End Sub

    ' ---- file explorer window ----

    <Fact>
    Public Sub FileExplorerWindowBrowsesSearchesSwitchesViewsAndCopiesThroughItsMenu()
        Using w As New TestWindow()
            Dim explorerService = w.Window.Services.FileExplorer
            Dim options As New DRAVOLIOApplicationFileExplorerOptions With {.Root = RootItem()}
            Dim handle = explorerService.Show("files", options)
            Settle()
            Dim explorer = InFloat(Of DRAVOLIOFileExplorerView)(w, handle)
            ' The explorer opens on the temp root and lists all three entries.
            Assert.Equal({"a.txt", "b.log", "sub"}, Names(explorer))

            ' A search for "log" leaves only b.log; ClearSearch restores the full listing before
            ' the next step.
            explorer.WithSearchText("log")
            Settle()
            Assert.Equal({"b.log"}, Names(explorer))
            explorer.ClearSearch()
            Settle()

            ' The view button opens the view-mode menu; Down then Enter picks the next mode.
            Dim viewBounds As SKRect
            ' The out parameter receives the button's logical bounds; a False result would mean
            ' the command bar has no view button.
            Assert.True(explorer.CommandBar.TryGetViewButtonBoundsLogical(viewBounds))
            Click(w, viewBounds.MidX, viewBounds.MidY)
            ' The view-mode menu opens as a float owned by "files.ViewMode".
            Assert.Contains(OpenOwners(w), Function(o) o = "files.ViewMode")
            Press(w, Keys.Home, Keys.Down, Keys.Enter)
            Assert.Equal(DRAVOLIOListViewMode.List, explorer.ListView.ViewMode)

            ' Copy a.txt from its menu, open sub, paste from the folder menu.
            RightClickRow(w, explorer, "a.txt")
            ' Entry 3 copies a.txt.
            MenuEntry(w, 3)
            ' Navigation is done in code instead of by clicking, leaving only the menu steps to
            ' the pointer.
            explorer.NavigateToFolder(Child(explorer, "sub"))
            Settle()
            Assert.Equal("sub", explorer.CurrentFolder.Name)
            RightClickEmptySpace(w, explorer)
            ' Entry 0 pastes into the folder now shown.
            MenuEntry(w, 0)

            Assert.True(File.Exists(P("sub", "a.txt")))
            Assert.True(File.Exists(P("a.txt")))
            ' The list now shows sub's contents, which hold only the pasted copy.
            Assert.Equal({"a.txt"}, Names(explorer))
        End Using
    End Sub

    <Fact>
    Public Sub FileExplorerMenuRenamesRefusesANameClashMovesAndDeletes()
        ' d.txt is written before the explorer opens, so a rename to it clashes.
        File.WriteAllText(P("d.txt"), "d")
        Using w As New TestWindow()
            Dim handle = w.Window.Services.FileExplorer.Show("files", New DRAVOLIOApplicationFileExplorerOptions With {.Root = RootItem()})
            Settle()
            Dim explorer = InFloat(Of DRAVOLIOFileExplorerView)(w, handle)

            ' Rename: the editor selects the name without its extension.
            RightClickRow(w, explorer, "a.txt")
            MenuEntry(w, 5)
            ' Typing "c" replaces the selected stem, so a.txt becomes c.txt.
            Type(w, "c")
            Press(w, Keys.Enter)
            Assert.True(File.Exists(P("c.txt")))
            Assert.False(File.Exists(P("a.txt")))
            Assert.Contains("c.txt", Names(explorer))

            ' A clash keeps the file and shows the warning.
            RightClickRow(w, explorer, "c.txt")
            MenuEntry(w, 5)
            ' Typing "d" asks for d.txt, which exists, so the rename is refused.
            Type(w, "d")
            Press(w, Keys.Enter)
            Assert.True(File.Exists(P("c.txt")))
            Assert.Contains(OpenOwners(w), Function(o) o = "files.Rename.Warning")
            ' Enter dismisses the warning.
            Press(w, Keys.Enter)
            Assert.DoesNotContain(OpenOwners(w), Function(o) o = "files.Rename.Warning")

            ' Cut then paste into sub moves the file.
            RightClickRow(w, explorer, "b.log")
            ' Entry 2 cuts b.log.
            MenuEntry(w, 2)
            explorer.NavigateToFolder(Child(explorer, "sub"))
            Settle()
            RightClickEmptySpace(w, explorer)
            MenuEntry(w, 0)
            Assert.True(File.Exists(P("sub", "b.log")))
            Assert.False(File.Exists(P("b.log")))
            ' After a cut is pasted, the file drop list is gone from the clipboard. This is the
            ' real system clipboard, shared with anything else on the machine.
            Assert.False(Clipboard.ContainsFileDropList())

            ' Delete removes it from the disk and the list.
            RightClickRow(w, explorer, "b.log")
            ' Entry 6 deletes b.log, which leaves sub empty.
            MenuEntry(w, 6)
            Assert.False(File.Exists(P("sub", "b.log")))
            Assert.Empty(Names(explorer))
        End Using
    End Sub

    ' ---- embedded explorer and picker ----

    <Fact>
    Public Sub EmbeddedExplorerAndPickerWorkInsideTheWindow()
        Using w As New TestWindow()
            ' The capture before either control is added gives the background colours for the
            ' paint checks below.
            Dim before = w.Capture()
            Dim view = w.Window.Controls.AddFileExplorerView(Sub(v) v.WithRoot(RootItem()).WithSize(560, 380).WithLocation(10, 60))
            Dim pickerResult As DRAVOLIOFilePickerResult = Nothing
            ' The picker sits to the right of the explorer (580 versus 10 to 570), and its *.log
            ' filter hides a.txt.
            Dim picker = w.Window.Controls.AddFilePickerControl(Sub(p) p.WithOpenFileMode().WithInitialPath(_root).WithFilter("*.log").WithSize(400, 380).WithLocation(580, 60))
            AddHandler picker.Accepted, Sub(s, e) pickerResult = e.Result
            Settle()

            Assert.Equal({"a.txt", "b.log", "sub"}, Names(view))
            Dim subItem = Child(view, "sub")
            Assert.True(subItem.IsFolder)
            view.NavigateToFolder(subItem)
            Settle()
            Assert.Empty(Names(view))
            ' GoBack returns True when there is a previous folder and brings back the three root
            ' entries.
            Assert.True(view.GoBack())
            Settle()
            Assert.Equal(3, Names(view).Count)

            picker.SelectFirst()
            ' With the *.log filter the first entry selected is expected to be b.log, and
            ' accepting raises Accepted with it.
            picker.AcceptSelection()
            Assert.Equal(P("b.log"), pickerResult.SelectedPath)

            Dim after = w.Capture()
            ' Counts pixels differing from the background colour sampled inside each control's
            ' area. Each rectangle sits 10 pixels inside its control's bounds, and more than 500
            ' differing pixels counts as painted.
            Assert.True(TestWindow.CountOtherThan(after, before.GetPixel(300, 250), New Rectangle(20, 70, 540, 360)) > 500, "the explorer is painted")
            Assert.True(TestWindow.CountOtherThan(after, before.GetPixel(780, 250), New Rectangle(590, 70, 380, 360)) > 500, "the picker is painted")
        End Using
    End Sub

    ' ---- file drop zone ----

    <Fact>
    Public Sub FileDropZoneTakesThePathsTheProgramFeedsIt()
        Using w As New TestWindow()
            Dim changes = 0
            Dim zone = w.Window.Controls.AddFileDropZone("Drop files", "Text files only",
                                                        Sub(z) z.WithAllowedExtensions("txt").WithMultipleSelection(True))
            ' The page layout gives the zone a full-width size, so its bounds are usable for the
            ' pixel check.
            w.Window.Controls.LayoutPage(Sub(page) page.FullWidth(zone))
            AddHandler zone.FilesChanged, Sub(s, e) changes += 1
            Dim before = w.Capture()

            ' Returns the number accepted: a.txt passes and b.log is rejected, giving 1.
            Assert.Equal(1, zone.AcceptDroppedFiles({P("a.txt"), P("b.log")}))

            Assert.Equal({P("a.txt")}, zone.AcceptedFiles.ToArray())
            Assert.Equal(1, zone.RejectedFileCount)
            Assert.Equal("File type not allowed", zone.LastRejectedReason)
            ' One FilesChanged event covers the whole batch.
            Assert.Equal(1, changes)
            Dim after = w.Capture()
            Dim differing = 0
            Dim b = zone.BoundsLogical
            ' Samples every third pixel inside a 10-pixel inset, and more than 50 changes counts
            ' as painted.
            For y = CInt(b.Top) + 10 To CInt(b.Bottom) - 10 Step 3
                For x = CInt(b.Left) + 10 To CInt(b.Right) - 10 Step 3
                    If before.GetPixel(x, y) <> after.GetPixel(x, y) Then differing += 1
                Next
            Next
            Assert.True(differing > 50, "the accepted and rejected rows are painted")
        End Using
    End Sub

    ' ---- rules the pickers rest on ----

    <Fact>
    Public Sub SavePickerConfirmsOnlyAnExistingNameAndNoKeepsItOpen()
        Using w As New TestWindow()
            Dim fp = w.Window.Services.FilePicker
            Dim accepted As New List(Of String)

            ' No: nothing is accepted and the picker stays for another name.
            Dim handle = fp.ShowSaveFile(initialPath:=_root, fileName:="a.txt", onAccepted:=Sub(r) accepted.Add(r.SelectedPath))
            Settle()
            Dim picker = InFloat(Of DRAVOLIOFilePickerControl)(w, handle)
            ' a.txt exists, so accepting raises the overwrite question, which Escape then answers
            ' with No.
            picker.AcceptSelection()
            Settle()
            Press(w, Keys.Escape)
            Assert.Empty(accepted)
            Assert.True(fp.IsOpen(handle))

            ' A name not on disk needs no question; a path separator in the name is refused.
            picker.FileName = "x/y.txt"
            Assert.False(picker.CanAccept)
            picker.FileName = "new.txt"
            picker.AcceptSelection()
            Settle()
            ' new.txt does not exist, so it is accepted at once as a full path under the root.
            Assert.Equal({P("new.txt")}, accepted.ToArray())
            Assert.DoesNotContain(OpenOwners(w), Function(o) o.EndsWith(".Overwrite.Confirm"))

            ' With confirmOverwrite off an existing name is accepted at once.
            handle = fp.ShowSaveFile(initialPath:=P("b.log"), confirmOverwrite:=False, onAccepted:=Sub(r) accepted.Add(r.SelectedPath))
            Settle()
            InFloat(Of DRAVOLIOFilePickerControl)(w, handle).AcceptSelection()
            Settle()
            Assert.Equal(P("b.log"), accepted.Last())
            Assert.False(fp.IsOpen(handle))
        End Using
    End Sub

    <Fact>
    Public Sub PickersHonourTheirSelectionRulesAndCancel()
        Using w As New TestWindow()
            Dim fp = w.Window.Services.FilePicker
            Dim results As New List(Of DRAVOLIOFilePickerResult)
            Dim cancelled = 0

            ' Open file: the filter hides other files and a folder cannot be returned; Cancel reports back.
            Dim handle = fp.ShowOpenFile(initialPath:=_root, filter:="*.log", onAccepted:=Sub(r) results.Add(r), onCancelled:=Sub() cancelled += 1)
            Settle()
            Dim picker = InFloat(Of DRAVOLIOFilePickerControl)(w, handle)
            ' The *.log filter removes a.txt from the list, so Index returns -1.
            Assert.Equal(-1, Index(picker, P("a.txt")))
            picker.Browser.SelectOnly(Index(picker, P("sub")))
            ' An open-file picker refuses a folder.
            Assert.False(picker.CanAccept)
            ClickButton(w, picker, "_cancelButton")
            Assert.Equal(1, cancelled)
            Assert.False(fp.IsOpen(handle))

            ' Folders: with nothing chosen the current folder is the answer.
            handle = fp.ShowPickFolders(initialPath:=_root, acceptCurrentPathWhenNoSelection:=True, onAccepted:=Sub(r) results.Add(r))
            Settle()
            ' Nothing is selected, so with acceptCurrentPathWhenNoSelection the current folder
            ' (the root) is the result.
            InFloat(Of DRAVOLIOFilePickerControl)(w, handle).AcceptSelection()
            Settle()

            ' Folder or drive: several at once, files refused.
            handle = fp.ShowPickFolderOrDrive(initialPath:=_root, onAccepted:=Sub(r) results.Add(r))
            Settle()
            picker = InFloat(Of DRAVOLIOFilePickerControl)(w, handle)
            picker.Browser.ToggleSelection(Index(picker, P("b.log")))
            ' A file among the toggled entries turns CanAccept off.
            Assert.False(picker.CanAccept)
            ' An empty path shows the drive level, where "/" can be toggled before returning to
            ' the root.
            picker.NavigateTo("")
            Settle()
            picker.Browser.ToggleSelection(Index(picker, "/"))
            picker.NavigateTo(_root)
            Settle()
            picker.Browser.ToggleSelection(Index(picker, P("sub")))
            picker.AcceptSelection()
            Settle()

            ' Closing by owner cancels.
            fp.ShowPickFolder("mine", initialPath:=_root, onCancelled:=Sub() cancelled += 1)
            Settle()
            ' Closing through the "mine" owner key runs onCancelled, which brings cancelled to 2.
            fp.CloseByOwner("mine")
            Settle()

            Assert.Equal(2, results.Count)
            Assert.Equal(_root, results(0).SelectedPath)
            ' Only sub is checked among the paths; the other toggled entries are not asserted.
            Assert.Contains(P("sub"), results(1).SelectedPaths)
            Assert.Equal(2, cancelled)

            ' A file that a folder picker refuses, clicked and then activated with Enter, is not what it reports as chosen.
            handle = fp.ShowPickFolder(initialPath:=_root)
            Settle()
            picker = InFloat(Of DRAVOLIOFilePickerControl)(w, handle)
            ClickRow(w, DirectCast(DataTests.MemberOf(picker.Browser, "_list"), DRAVOLIOListView), Index(picker, P("a.txt")))
            Press(w, Keys.Enter)
            Assert.True(fp.IsOpen(handle))
            ' The clicked file is not taken as the selection, so SelectedPath is an empty string.
            Assert.Equal("", picker.SelectedPath)
        End Using
    End Sub

    ' ---- rules the explorer window rests on ----

    <Fact>
    Public Sub ExplorerWindowsListMountsShowAProgramViewAndAcceptAnActivatedFile()
        Using w As New TestWindow()
            Dim fe = w.Window.Services.FileExplorer
            Dim cancelled = 0
            Dim computer = fe.ShowComputer("computer", onCancelled:=Sub() cancelled += 1)
            Settle()
            Dim explorer = InFloat(Of DRAVOLIOFileExplorerView)(w, computer)
            Dim drives = explorer.ListView.Items.Select(Function(i) TryCast(i.Tag, DRAVOLIOFileExplorerItem)).Where(Function(i) i IsNot Nothing AndAlso i.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot).ToList()
            ' GetFullPath normalises each drive root before it is compared with "/".
            Assert.Contains(drives, Function(d) Path.GetFullPath(d.FullPath) = "/")
            explorer.NavigateToFolder(drives.First(Function(d) Path.GetFullPath(d.FullPath) = "/"))
            Settle()
            ' This expects the machine's root to hold a tmp folder.
            Assert.Contains("tmp", Names(explorer))
            fe.CloseByOwner("computer")
            Settle()
            ' CloseByOwner runs onCancelled for the computer window.
            Assert.Equal(1, cancelled)

            ' A view the program built, shown as a window; Escape closes it.
            Dim closed = 0
            ' ShowExplorer shows a view the program built itself, under the owner key "own".
            Dim own = fe.ShowExplorer(DRAVOLIOFileExplorerView.Create().WithRoot(RootItem()), "own", onClosed:=Sub() closed += 1)
            Settle()
            Assert.Equal({"a.txt", "b.log", "sub"}, Names(InFloat(Of DRAVOLIOFileExplorerView)(w, own)))
            Press(w, Keys.Escape)
            Assert.Equal(1, closed)
            Assert.False(fe.IsOpen(own))

            ' AcceptOnItemActivated: activating a file closes the window with it as the result.
            Dim accepted As DRAVOLIOApplicationFileExplorerResult = Nothing
            Dim handle = fe.Show("files", New DRAVOLIOApplicationFileExplorerOptions With {.Root = RootItem(), .AcceptOnItemActivated = True},
                                 onAccepted:=Sub(r) accepted = r)
            Settle()
            explorer = InFloat(Of DRAVOLIOFileExplorerView)(w, handle)
            ' Selects the row by its text, then FocusList makes sure Enter reaches the list.
            explorer.ListView.SelectedIndex = explorer.ListView.Items.ToList().FindIndex(Function(i) i.Text = "b.log")
            explorer.FocusList()
            Press(w, Keys.Enter)
            ' Activating the file both closes the window and hands the item back as the result.
            Assert.Equal("b.log", accepted.SelectedItem.Name)
            Assert.False(fe.IsOpen(handle))
        End Using
    End Sub
End Class
