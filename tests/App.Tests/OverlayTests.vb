Imports ZenleNor.Application
Imports ZenleNor.Controls

''' <summary>Overlays a program opens on its window: message boxes, prompts, toasts, progress, tooltips, menus.</summary>
Public Class OverlayTests
    ''' <summary>
    ''' Middle band of the window, x 250 to 749 and y 230 to 469, where message boxes, prompts and
    ''' the progress overlay are expected to draw; sampled every second pixel by Changed, it gives
    ''' 250 × 120 = 30000 points.
    ''' </summary>
    Private Shared ReadOnly Centre As New Rectangle(250, 230, 500, 240)

    ''' <summary>
    ''' Sends the named event to the window's drawing surface and, unless pump is False, drains the
    ''' message queue so the overlay has reacted and repainted before the caller checks anything.
    ''' </summary>
    Friend Shared Sub Raise(w As TestWindow, onName As String, e As EventArgs, Optional pump As Boolean = True)
        TestWindow.RaiseOnSurface(w.Form, onName, e)
        If pump Then TestWindow.Pump()
    End Sub

    ' Pumps first: a key pressed while an overlay is still opening is not routed to it.
    Friend Shared Sub Key(w As TestWindow, k As Keys)
        TestWindow.Pump()
        Raise(w, "OnKeyDown", New KeyEventArgs(k))
        Raise(w, "OnKeyUp", New KeyEventArgs(k))
    End Sub

    ''' <summary>
    ''' Moves the pointer to the point before pressing, so hover state is already on the target when
    ''' the press and release arrive there.
    ''' </summary>
    Friend Shared Sub Click(w As TestWindow, pt As Point, Optional button As MouseButtons = MouseButtons.Left)
        Raise(w, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, pt.X, pt.Y, 0))
        Raise(w, "OnMouseDown", New MouseEventArgs(button, 1, pt.X, pt.Y, 0))
        Raise(w, "OnMouseUp", New MouseEventArgs(button, 1, pt.X, pt.Y, 0))
    End Sub

    ''' <summary>Pixels of the area that differ between two captures.</summary>
    Friend Shared Function Changed(a As Bitmap, b As Bitmap, area As Rectangle) As Integer
        ' Samples only every second column and row, so the count is of sampled points, at most
        ' about a quarter of the area's pixels; thresholds such as 500 or 300 are in these units,
        ' and the area must lie inside both bitmaps.
        Dim n As Integer = 0
        For y As Integer = area.Top To area.Bottom - 1 Step 2
            For x As Integer = area.Left To area.Right - 1 Step 2
                If a.GetPixel(x, y).ToArgb() <> b.GetPixel(x, y).ToArgb() Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>Centre of the pixels of a colour in the area: where a user sees a coloured button.</summary>
    Friend Shared Function Find(bmp As Bitmap, area As Rectangle, colour As Func(Of Color, Boolean)) As Point
        ' Sums the coordinates of every matching pixel and divides by their count with integer
        ' division; for example, matches at x 100 to 109 on rows 50 and 51 give 20 pixels, too few
        ' to pass.
        Dim sx, sy, n As Integer
        For y As Integer = area.Top To area.Bottom - 1
            For x As Integer = area.Left To area.Right - 1
                If colour(bmp.GetPixel(x, y)) Then sx += x : sy += y : n += 1
            Next
        Next
        ' Needing more than 20 matches keeps the division below from dividing by zero and keeps a
        ' few stray tinted pixels from being taken for a button.
        Assert.True(n > 20, "no such colour drawn")
        Return New Point(sx \ n, sy \ n)
    End Function

    Private Shared Function IsRed(c As Color) As Boolean
        ' Red must exceed green by over 50 and blue by over 40: (200, 100, 100) passes, while
        ' (200, 160, 100) fails because 200 is not above 210.
        Return c.R > c.G + 50 AndAlso c.R > c.B + 40
    End Function

    Private Shared Function IsBlue(c As Color) As Boolean
        ' Only the blue-over-red margin is tested, so green is ignored: (30, 120, 220) passes,
        ' while (100, 100, 150) fails because 150 is not above 160.
        Return c.B > c.R + 60
    End Function

    ' ---- 9. Message boxes ----

    <Fact>
    Public Sub MessageBoxesQueueAndReportOkToOnClosed()
        ' Four boxes are opened at once, and the closed list records both which callbacks ran and
        ' in what order.
        Using w As New TestWindow()
            Dim closed As New List(Of String)
            Dim d = w.Window.Services.Dialogs
            ' The blank capture is taken before any box opens, so it serves as the baseline both
            ' while the boxes are shown and after they have all closed.
            Using blank = w.Capture()
                d.Information("Saved", onClosed:=Sub(a) closed.Add("info " & a.Result.Value.ToString()))
                d.Success("Done", onClosed:=Sub(a) closed.Add("success " & a.Result.Value.ToString()))
                d.Warning("Low disk", onClosed:=Sub(a) closed.Add("warning " & a.Result.Value.ToString()))
                d.Error("Failed", onClosed:=Sub(a) closed.Add("error " & a.Result.Value.ToString()))
                Using shown = w.Capture()
                    Assert.True(Changed(blank, shown, Centre) > 500)
                End Using
                ' Showing a box runs none of the callbacks; they wait for a key.
                Assert.Empty(closed)
                ' One Enter per box: each press answers only the front box, so the list order
                ' below proves the boxes queue in the order they were raised.
                For i As Integer = 1 To 4
                    Key(w, Keys.Enter)
                Next
                Assert.Equal({"info OK", "success OK", "warning OK", "error OK"}, closed)
                Using after = w.Capture()
                    ' Zero changed samples means the last box has gone and it left nothing behind
                    ' in the centre band.
                    Assert.Equal(0, Changed(blank, after, Centre))
                End Using
            End Using
        End Using
    End Sub

    ' ---- 10. Question, confirm, delete prompts ----

    <Fact>
    Public Sub QuestionAndDeletePromptDeliverTheAnswer()
        Using w As New TestWindow()
            Dim d = w.Window.Services.Dialogs
            Dim answer As DRAVOLIOApplicationClosedEventArgs = Nothing
            d.Question("Save", "Save changes?", onClosed:=Sub(a) answer = a)
            ' Escape answers the question as No and also flags it as cancelled, which the two
            ' asserts below check separately.
            Key(w, Keys.Escape)
            Assert.Equal(DRAVOLIOApplicationDialogResult.No, answer.Result.Value)
            Assert.True(answer.WasCancelled)

            Dim steps As New List(Of String)
            ' The delete prompt is answered with the mouse rather than a key: its red button is
            ' located in a capture and clicked.
            d.DeleteConfirmAction("Delete", "Delete report.pdf?",
                                  onAccepted:=Sub() steps.Add("accepted"),
                                  onCancelled:=Sub() steps.Add("cancelled"),
                                  onClosed:=Sub(a) steps.Add("closed " & a.Result.Value.ToString()))
            Using shown = w.Capture()
                Click(w, Find(shown, Centre, AddressOf IsRed))
            End Using
            ' onAccepted runs before onClosed, and the result passed to onClosed is OK.
            Assert.Equal({"accepted", "closed OK"}, steps)
        End Using
    End Sub

    <Fact>
    Public Sub PromptsRunExactlyOneBranchBeforeOnClosed()
        Using w As New TestWindow()
            Dim d = w.Window.Services.Dialogs
            Dim steps As New List(Of String)
            ' Confirm accepts on Enter (OK); the delete prompt's Enter is its safe default, Cancel.
            d.ConfirmAction("Sync", "Sync now?", onAccepted:=Sub() steps.Add("sync yes"),
                            onCancelled:=Sub() steps.Add("sync no"), onClosed:=Sub(a) steps.Add("sync closed"))
            ' Enter accepts the confirm prompt, running its onAccepted branch and then onClosed.
            Key(w, Keys.Enter)
            d.DeleteConfirmAction("Delete", "Delete all?", onAccepted:=Sub() steps.Add("delete yes"),
                                  onCancelled:=Sub() steps.Add("delete no"),
                                  onClosed:=Sub(a) steps.Add("delete closed " & a.Result.Value.ToString()))
            Key(w, Keys.Enter)
            ' Each prompt runs exactly one of its two branches, always before its own onClosed,
            ' and the delete prompt reports Cancel for Enter.
            Assert.Equal({"sync yes", "sync closed", "delete no", "delete closed Cancel"}, steps)
        End Using
    End Sub

    <Fact>
    Public Sub PromptClosedByCodeCountsAsNotAccepted()
        Using w As New TestWindow()
            Dim steps As New List(Of String)
            ' Starts as Accepted, so the Programmatic check below only passes if onClosed really
            ' ran and overwrote it.
            Dim reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Accepted
            Dim h = w.Window.Services.Dialogs.ConfirmAction("Sync", "Sync now?",
                        onAccepted:=Sub() steps.Add("yes"), onCancelled:=Sub() steps.Add("no"),
                        onClosed:=Sub(a) reason = a.CloseReason)
            ' Pumps first so the prompt is open before the handle closes it.
            TestWindow.Pump()
            Assert.True(h.Close())
            TestWindow.Pump()
            ' Closing from code runs onCancelled only and never onAccepted.
            Assert.Equal({"no"}, steps)
            Assert.Equal(DRAVOLIOApplicationCloseReason.Programmatic, reason)
            Assert.False(h.IsOpen)
        End Using
    End Sub

    ' ---- 11. Toasts ----

    <Fact>
    Public Sub ToastsShowDismissAndClear()
        Using w As New TestWindow()
            Dim t = w.Window.Services.Toasts
            ' Bottom-right area, x 540 to 999 and y 540 to 699, where toasts are expected to be
            ' drawn.
            Dim corner As New Rectangle(540, 540, 460, 160)
            Using blank = w.Capture()
                ' One toast of each of the six kinds; each call returns an id that must be
                ' positive and different from the others.
                Dim ids = {t.Info("a"), t.Success("b"), t.Warning("c"), t.Failure("d"), t.Error("e"), t.Danger("f")}
                Assert.Equal(6, ids.Distinct().Count())
                Assert.All(ids, Sub(i) Assert.True(i > 0))
                Assert.True(t.HasAnyToast)
                Assert.True(t.Dismiss(ids(5)))
                ' An id that was never issued is reported as not dismissed instead of raising an
                ' error.
                Assert.False(t.Dismiss(12345))
                t.ClearAll()
                Assert.False(t.HasAnyToast)

                Dim acted As Boolean = False
                ' Persistent keeps the toast up until it is acted on, so the capture and click
                ' below find it; the action's button is located by its blue pixels.
                Dim id = t.Show(DRAVOLIOToastOptions.Warning("Disk almost full", "Storage").Persistent().WithAction("Open", Sub() acted = True))
                Using shown = w.Capture()
                    Assert.True(Changed(blank, shown, corner) > 300)
                    Click(w, Find(shown, corner, AddressOf IsBlue))
                End Using
                Assert.True(acted)
                ' A capture pumps the queue, so removal of the acted-on toast takes effect before
                ' HasAnyToast is read.
                w.Capture().Dispose()
                Assert.False(t.HasAnyToast)
                ' Once a toast is gone its id can no longer be dismissed.
                Assert.False(t.Dismiss(id))

                ' A toast shown while a progress operation is open is drawn at once.
                Dim p = w.Window.Services.Progress.ShowOperation("Copying", "file 1 of 4", 10)
                Using during = w.Capture()
                    t.Show(DRAVOLIOToastOptions.Success("Saved").Persistent())
                    Using both = w.Capture()
                        ' The two captures differ only by the toast, so a change in the corner
                        ' shows it was drawn while the progress overlay stayed open.
                        Assert.True(Changed(during, both, corner) > 300)
                    End Using
                End Using
                p.Close()
            End Using
        End Using
    End Sub

    ' A path too wide for the toast's text column, after other words, is cut with an ellipsis
    ' instead of being drawn past the toast's right edge.
    <Fact>
    Public Sub ToastCutsAnOverlongWordAtItsEdge()
        Using w As New TestWindow()
            Dim t = w.Window.Services.Toasts
            Using blank = w.Capture()
                t.Show(DRAVOLIOToastOptions.Info("Saved to C:\Users\someone\Documents\Projects\QuarterlyReport\Final\Version3\Export.pdf just now", "Export").Persistent())
                Using shown = w.Capture()
                    Assert.True(Changed(blank, shown, New Rectangle(540, 540, 460, 160)) > 300)
                    ' A 16-pixel strip at the window's right edge, x 984 to 999, stays unchanged,
                    ' showing the long path was cut before reaching it.
                    Assert.Equal(0, Changed(blank, shown, New Rectangle(984, 580, 16, 110)))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TimedToastExpiresWhilePersistentToastStays()
        Using w As New TestWindow()
            Dim t = w.Window.Services.Toasts
            Dim corner As New Rectangle(540, 540, 460, 160)
            Using blank = w.Capture()
                ' Expires after 1000 ms, while the loop below samples the screen only up to 700
                ' ms.
                Dim timed = t.Show(DRAVOLIOToastOptions.Info("Copied").WithDuration(1000))
                Dim clock = Stopwatch.StartNew()
                ' Well before its time is up the timed toast is still drawn. Paint, not Capture:
                ' pumping would wait for its motion to end.
                Dim last As Integer = 0
                While clock.ElapsedMilliseconds < 700
                    Threading.Thread.Sleep(40)
                    Using now = Paint(w)
                        last = Changed(blank, now, corner)
                    End Using
                End While
                ' Only the last paint before 700 ms is checked: the timed toast must still be
                ' visible that close to its end.
                Assert.True(last > 300)
                Dim kept = t.Show(DRAVOLIOToastOptions.Info("Offline").Persistent())
                ' Each Capture pumps the queue, giving the toast timer a chance to fire well past
                ' 1000 ms.
                While clock.ElapsedMilliseconds < 2500
                    w.Capture().Dispose()
                End While
                ' The timed toast has already removed itself, so Dismiss finds nothing, while the
                ' persistent one is still there to dismiss.
                Assert.False(t.Dismiss(timed))
                Assert.True(t.Dismiss(kept))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ToastOpenAnimationEndsAtSixtyFramesPerSecond()
        ' At 16 ms frames the last eased open step is within 0.0001 of the end; it must still end.
        Dim state As New DRAVOLIOToastStateController()
        state.ShowToast(DRAVOLIOToastOptions.Info("Saved").Persistent(), 4, 16, True)
        ' Twenty 16 ms frames, 320 ms in all, must bring the open progress to exactly 1 and stop
        ' all motion.
        For frame As Integer = 1 To 20
            state.Tick(16, 16, 4)
        Next
        Assert.Equal(1.0F, state.Items(0).OpenProgress)
        Assert.False(state.HasActiveMotion(4))
    End Sub

    ' ---- 12. Progress overlay ----

    <Fact>
    Public Sub ProgressOverlayShowsUpdatesAndCloses()
        Using w As New TestWindow()
            Dim toasts = w.Window.Services.Toasts
            Using blank = w.Capture()
                ' A toast still showing neither keeps the progress overlay out nor is hidden by it.
                toasts.Show(DRAVOLIOToastOptions.Warning("Export started").Persistent())
                Dim p = w.Window.Services.Progress.ShowOperation("Copying", "file 1 of 4", 10)
                Assert.True(p.IsOpen)
                Using at10 = w.Capture()
                    Assert.True(Changed(blank, at10, Centre) > 500)
                    ' The toast corner still differs from the blank capture, so the overlay did
                    ' not hide the toast.
                    Assert.True(Changed(blank, at10, New Rectangle(540, 540, 460, 160)) > 300)
                    p.Update("file 3 of 4", 75)
                    Using at75 = w.Capture()
                        ' Blue pixels across the whole window must more than triple between 10 and
                        ' 75, showing the bar fill grows with the value.
                        Assert.True(Count(at75, AddressOf IsBlue) > Count(at10, AddressOf IsBlue) * 3)
                    End Using
                End Using
                p.Close()
                toasts.ClearAll()
                Assert.False(p.IsOpen)
                Using after = w.Capture()
                    Assert.Equal(0, Changed(blank, after, Centre))
                End Using
                ' Nor does a toast that has gone.
                Assert.True(w.Window.Services.Progress.ShowOperation("Moving", "b", 20).IsOpen)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SecondProgressOperationReplacesTheFirst()
        Using w As New TestWindow()
            Dim first = w.Window.Services.Progress.ShowOperation("Copying", "a", 10)
            Dim second = w.Window.Services.Progress.ShowOperation("Moving", "b", 20)
            ' After a pump the first handle reports closed and only the second stays open.
            TestWindow.Pump()
            Assert.False(first.IsOpen)
            Assert.True(second.IsOpen)
            second.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ProgressBoxJustBelowItsMinimumHeightKeepsItsBar()
        Using w As New TestWindow()
            ' 114 is the box's minimum height; one pixel less must not give a taller bar.
            Dim full = w.Window.Controls.AddOperationProgressBox("Copying", "file 1", Sub(b) b.BoundsLogical = New SKRect(20, 20, 420, 134))
            Dim shorter = w.Window.Controls.AddOperationProgressBox("Copying", "file 1", Sub(b) b.BoundsLogical = New SKRect(20, 200, 420, 313))
            full.Value = 50
            shorter.Value = 50
            Using bmp = w.Capture()
                ' Counts blue pixels down the column at x 120 across each box's height, giving the
                ' bar's drawn height.
                Dim barHeight = Function(box As DRAVOLIOOperationProgressBox) Enumerable.Range(CInt(box.BoundsLogical.Top), CInt(box.BoundsLogical.Height)).Count(Function(y) IsBlue(bmp.GetPixel(120, y)))
                Assert.Equal(barHeight(full), barHeight(shorter))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Same every-second-pixel sampling as Changed, over the whole bitmap and for one colour.
    ''' </summary>
    Private Shared Function Count(bmp As Bitmap, colour As Func(Of Color, Boolean)) As Integer
        Dim n As Integer = 0
        For y As Integer = 0 To bmp.Height - 1 Step 2
            For x As Integer = 0 To bmp.Width - 1 Step 2
                If colour(bmp.GetPixel(x, y)) Then n += 1
            Next
        Next
        Return n
    End Function

    ' ---- 13. Tooltips ----

    ' An open tooltip animates every frame, so DoEvents never drains: these paint without pumping.
    Private Shared Function Paint(w As TestWindow) As Bitmap
        ' Draws the surface straight into a new bitmap without pumping; the caller disposes the
        ' bitmap.
        Dim s = TestWindow.FindSurface(w.Form)
        Dim bmp As New Bitmap(s.Width, s.Height)
        s.DrawToBitmap(bmp, New Rectangle(0, 0, s.Width, s.Height))
        Return bmp
    End Function

    Private Shared Function HoverChanges(w As TestWindow, blank As Bitmap, pt As Point) As Integer
        ' The move is sent without pumping, because a tooltip's animation would keep the queue
        ' busy.
        Raise(w, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, pt.X, pt.Y, 0), pump:=False)
        ' A 400 × 240 box centred on the pointer, clipped to the window; for (460, 320) it is x
        ' 260 to 659 and y 200 to 439.
        Dim area = Rectangle.Intersect(New Rectangle(pt.X - 200, pt.Y - 120, 400, 240), New Rectangle(Point.Empty, blank.Size))
        Dim best As Integer = 0
        Dim clock = Stopwatch.StartNew()
        ' Paints every 40 ms for 1.5 s and keeps the largest change, so a tooltip that shows late
        ' or fades still counts.
        While clock.ElapsedMilliseconds < 1500
            Threading.Thread.Sleep(40)
            Using now = Paint(w)
                best = Math.Max(best, Changed(blank, now, area))
            End Using
        End While
        ' Moves the pointer away to (5, 5) so the next hover starts from a pointer that was
        ' outside the control.
        Raise(w, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 5, 5, 0), pump:=False)
        Return best
    End Function

    <Fact>
    Public Sub TooltipShowsOnHoverUntilRemoved()
        Using w As New TestWindow()
            ' The button spans 400 to 520 by 300 to 340, so (460, 320) below is its centre.
            Dim save = w.Window.Controls.AddButton("Save", Sub(b) b.BoundsLogical = New SKRect(400, 300, 520, 340))
            save.Tooltip = "Save the document"
            Dim target = w.Window.Services.Tooltips.Register(save)
            Using blank = w.Capture()
                Dim pt As New Point(460, 320)
                Assert.True(HoverChanges(w, blank, pt) > 100)
                w.Window.Services.Tooltips.Remove(target)
                Assert.False(target.IsRegistered)
                Using hidden = Paint(w)
                    ' The same box HoverChanges used for (460, 320), checked right after removal
                    ' without hovering.
                    Assert.Equal(0, Changed(blank, hidden, New Rectangle(260, 200, 400, 240)))
                End Using
                Assert.Equal(0, HoverChanges(w, blank, pt))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClearedTooltipsAndBlankTextShowNothing()
        Using w As New TestWindow()
            Dim a = w.Window.Controls.AddButton("A", Sub(b) b.BoundsLogical = New SKRect(100, 300, 220, 340))
            Dim blankTip = w.Window.Controls.AddButton("B", Sub(b) b.BoundsLogical = New SKRect(600, 300, 720, 340))
            a.Tooltip = "First"
            ' Text made only of spaces is registered like any other tooltip, yet hovering its
            ' button must draw nothing.
            blankTip.Tooltip = "   "
            w.Window.Services.Tooltips.Register(a)
            w.Window.Services.Tooltips.Register(blankTip)
            Using blank = w.Capture()
                Assert.Equal(0, HoverChanges(w, blank, New Point(660, 320)))
                ' Clear drops every registration, so "First" no longer shows either.
                w.Window.Services.Tooltips.Clear()
                Assert.Equal(0, HoverChanges(w, blank, New Point(160, 320)))
            End Using
        End Using
    End Sub

    ' ---- 14. Context menus ----

    Private Shared Sub RightClick(w As TestWindow, pt As Point)
        ' Unlike Click, no move is sent first; the menu opens at the press point.
        Raise(w, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, pt.X, pt.Y, 0))
        Raise(w, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, pt.X, pt.Y, 0))
    End Sub

    <Fact>
    Public Sub ContextMenuCommandReachesOnCommand()
        Using w As New TestWindow()
            Dim commands As New List(Of String)
            ' Right-clicks inside 0 to 600 by 400 to 700 open a two-row menu, and choosing a row
            ' passes its command string to OnCommand.
            w.Window.Services.ContextMenus.Register("files", New SKRect(0, 400, 600, 700),
                                                   Sub(m) m.AddAction("Copy", "copy").AddAction("Paste", "paste")).
                                           OnCommand(Sub(c) commands.Add(c))
            ' x 100 to 299 and y 500 to 599, just below and right of where the menu is opened at
            ' (100, 500).
            Dim menuArea As New Rectangle(100, 500, 200, 100)
            Using blank = w.Capture()
                RightClick(w, New Point(100, 500))
                Using shown = w.Capture()
                    Assert.True(Changed(blank, shown, menuArea) > 300)
                End Using
                ' The menu opens at the pointer; its first row, "Copy", lies just below it.
                Click(w, New Point(125, 527))
                Assert.Equal({"copy"}, commands)
                ' With the pointer resting in the window outside the menu, the keys pick the second row.
                RightClick(w, New Point(100, 500))
                ' The real system cursor is moved into the window and put back before the asserts.
                Dim resting = Cursor.Position
                Cursor.Position = TestWindow.FindSurface(w.Form).PointToScreen(New Point(700, 300))
                Raise(w, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 700, 300, 0))
                ' Two Downs followed by Enter pick Paste, the second row.
                For Each k In {Keys.Down, Keys.Down, Keys.Enter}
                    Key(w, k)
                Next
                Cursor.Position = resting
                Assert.Equal({"copy", "paste"}, commands)
                Using after = w.Capture()
                    ' After a choice the menu is closed and its area matches the blank capture
                    ' again.
                    Assert.Equal(0, Changed(blank, after, menuArea))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ContextMenuOpensOnlyInsideLiveRegions()
        Using w As New TestWindow()
            Dim commands As New List(Of String)
            Dim own As Boolean = False
            Dim menus = w.Window.Services.ContextMenus
            ' The only live region is 0 to 500 by 0 to 300, and its single item has its own
            ' handler.
            menus.Register("grid", New SKRect(0, 0, 500, 300), Sub(m) m.AddAction("Refresh", "refresh", Sub() own = True)).
                  OnCommand(Sub(c) commands.Add(c))
            Dim whole As New Rectangle(0, 0, 1000, 700)
            Using blank = w.Capture()
                ' (700, 500) lies outside the region, so nothing in the whole 1000 × 700 window
                ' may change.
                RightClick(w, New Point(700, 500))
                Using outside = w.Capture()
                    Assert.Equal(0, Changed(blank, outside, whole))
                End Using
                ' An item with its own handler runs it instead of raising OnCommand.
                RightClick(w, New Point(100, 100))
                ' The same offset from the pointer as in the Copy click, hitting the first row.
                Click(w, New Point(125, 127))
                Assert.True(own)
                Assert.Empty(commands)
                RightClick(w, New Point(100, 100))
                ' The menu is closed from code and then pumped so the repaint shows it gone.
                menus.Close()
                TestWindow.Pump()
                Using closed = w.Capture()
                    Assert.Equal(0, Changed(blank, closed, whole))
                End Using
                ' Clear removes the region, so a right-click inside it opens nothing.
                menus.Clear()
                RightClick(w, New Point(100, 100))
                Using cleared = w.Capture()
                    Assert.Equal(0, Changed(blank, cleared, whole))
                End Using
            End Using
        End Using
    End Sub
End Class
