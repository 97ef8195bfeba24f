Imports ZenleNor.Controls

''' <summary>Popover, drawer and side panel, feedback controls and the notification centre.</summary>
Public Class OverlayPanelsTests
    ''' <summary>
    ''' The full 1000 by 700 area is used to check that nothing on screen differs.
    ''' </summary>
    Private Shared ReadOnly Whole As New Rectangle(0, 0, 1000, 700)

    Private Shared Function Changed(a As Bitmap, b As Bitmap, area As Rectangle) As Integer
        ' Delegates to OverlayTests.Changed so both test classes count changed pixels the same
        ' way.
        Return OverlayTests.Changed(a, b, area)
    End Function

    Private Shared Function Area(r As SKRect) As Rectangle
        ' CInt rounds each float edge to the nearest integer to make a pixel Rectangle.
        Return New Rectangle(CInt(r.Left), CInt(r.Top), CInt(r.Width), CInt(r.Height))
    End Function

    ''' <summary>Share of the box around all changed pixels of the area that changed: near 1 where a surface is drawn, low for bare text.</summary>
    Private Shared Function Filled(a As Bitmap, b As Bitmap, area As Rectangle) As Double
        Dim box = Rectangle.Empty
        For y As Integer = area.Top To area.Bottom - 1
            For x As Integer = area.Left To area.Right - 1
                If a.GetPixel(x, y).ToArgb() <> b.GetPixel(x, y).ToArgb() Then
                    ' The box grows one differing pixel at a time. The first pixel starts it
                    ' directly, because a union with Empty would also take in the origin.
                    box = If(box.IsEmpty, New Rectangle(x, y, 1, 1), Rectangle.Union(box, New Rectangle(x, y, 1, 1)))
                End If
            Next
        Next
        ' No change returns 0 and avoids a division by zero. Otherwise the count is divided by the
        ' halved, rounded-up box sides: a 100 by 40 box gives 50 × 20 = 1000, and a 7 by 3 box
        ' gives 4 × 2 = 8.
        Return If(box.IsEmpty, 0, Changed(a, b, box) / Math.Ceiling(box.Width / 2) / Math.Ceiling(box.Height / 2))
    End Function

    ' ---- 15. Popover, drawer, side panel ----

    <Fact>
    Public Sub PopoverAndDrawerOpenAndCloseAsAUserExpects()
        Using w As New TestWindow()
            Dim events As New List(Of String)
            Dim pop = w.Window.Controls.CreatePopover("Shortcut", "Ctrl+S saves")
            AddHandler pop.Opened, Sub() events.Add("pop opened")
            AddHandler pop.Closed, Sub() events.Add("pop closed")
            Dim drawer = w.Window.Controls.CreateDrawer("Filters")
            AddHandler drawer.Opened, Sub() events.Add("drawer opened")
            AddHandler drawer.Closed, Sub() events.Add("drawer closed")
            Dim note = DRAVOLIOLabel.Create("Only unread")
            drawer.Add(note, New SKRect(0, 0, 200, 40))
            Dim rightSide As New Rectangle(640, 0, 360, 700)
            Using blank = w.Capture()
                ' The popover opens against the 80 by 30 rectangle at 100,100 and is expected to
                ' appear within the 400 by 150 band starting at y 100.
                pop.Open(100, 100, 80, 30)
                Assert.True(pop.IsOpen)
                Using shown = w.Capture()
                    Assert.True(Changed(blank, shown, New Rectangle(0, 100, 400, 150)) > 100)
                    ' A ratio above 0.6 means the changed pixels fill their box, as a drawn
                    ' surface does, rather than scattered text strokes.
                    Assert.True(Filled(blank, shown, New Rectangle(0, 100, 400, 150)) > 0.6)
                End Using
                OverlayTests.Key(w, Keys.Escape)
                Assert.False(pop.IsOpen)

                drawer.Open()
                Assert.True(drawer.IsOpen)
                Using shown = w.Capture()
                    ' More than 2000 changed pixels in the right-hand 360 px strip show the drawer
                    ' panel.
                    Assert.True(Changed(blank, shown, rightSide) > 2000)
                    ' The label added to the drawer is placed in its panel and drawn there.
                    Dim placed = Area(note.BoundsLogical)
                    ' The note keeps its 200 px width and lands inside the right strip.
                    Assert.True(rightSide.Contains(placed) AndAlso placed.Width = 200, placed.ToString())
                    drawer.Remove(note)
                    Using removed = w.Capture()
                        ' After Remove, the note's former area is drawn differently, so the
                        ' removal repaints it.
                        Assert.True(Changed(shown, removed, placed) > 20)
                    End Using
                End Using
                ' The side panel's close button: a 32 px square, 12 px from the right, centred in the 56 px header.
                Dim panel = drawer.Panel.BoundsLogical
                ' 28 from the right edge is 12 px of margin plus half of the 32 px button, and 28
                ' down is half of the 56 px header. A panel ending at x 1000 gives x 972.
                OverlayTests.Click(w, New Point(CInt(panel.Right - 28), CInt(panel.Top + 28)))
                Assert.False(drawer.IsOpen)
                Using after = w.Capture()
                    ' After closing, the window matches the blank capture pixel for pixel, so
                    ' neither overlay leaves a trace.
                    Assert.Equal(0, Changed(blank, after, Whole))
                End Using
            End Using
            ' Each overlay raises Opened and then Closed exactly once, in this order.
            Assert.Equal({"pop opened", "pop closed", "drawer opened", "drawer closed"}, events)
        End Using
    End Sub

    <Fact>
    Public Sub OutsideClickClosesPopoverUnlessItsPolicyKeepsIt()
        Using w As New TestWindow()
            Dim pop = w.Window.Controls.CreatePopover("Tip", "Body")
            pop.Open(100, 100, 80, 30)
            OverlayTests.Click(w, New Point(800, 600))
            Assert.False(pop.IsOpen)
            ' WithDismissPolicy returns the popover, so Open can chain. With both dismissals
            ' turned off, the outside click and Escape leave it open, and only Close shuts it.
            pop.WithDismissPolicy(closeOnOutsidePointer:=False, closeOnEscape:=False).Open(100, 100, 80, 30)
            OverlayTests.Click(w, New Point(800, 600))
            OverlayTests.Key(w, Keys.Escape)
            Assert.True(pop.IsOpen)
            pop.Close()
            Assert.False(pop.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub LeftDrawerDocksLeftAndEscapeClosesIt()
        Using w As New TestWindow()
            Dim drawer = w.Window.Controls.CreateDrawer("Navigation", DRAVOLIODrawerSide.Left)
            Using blank = w.Capture()
                drawer.Open()
                Using shown = w.Capture()
                    ' The left drawer changes the left 360 px strip but leaves everything from x
                    ' 700 onward untouched.
                    Assert.True(Changed(blank, shown, New Rectangle(0, 0, 360, 700)) > 2000)
                    Assert.Equal(0, Changed(blank, shown, New Rectangle(700, 0, 300, 700)))
                End Using
                OverlayTests.Key(w, Keys.Escape)
                Assert.False(drawer.IsOpen)
            End Using
        End Using
    End Sub

    ' ---- 16. Status banner, callout, badge, empty state, loading skeleton ----

    <Fact>
    Public Sub FeedbackControlsDrawInTheirBounds()
        Using w As New TestWindow()
            Dim c = w.Window.Controls
            Using blank = w.Capture()
                Dim callout = c.AddCallout("Tip", "Drag files here")
                ' The array is typed as the common base class so the loop can read each control's
                ' pixel bounds.
                Dim placed = New ZenleNor.Controls.DRAVOLIOControlBase() {
                    c.AddStatusBanner("Saved", "All changes are stored", DRAVOLIOToastTone.Success), callout,
                    c.AddBadge("3", DRAVOLIOToastTone.Danger), c.AddEmptyState("No files", "Add a file to begin"),
                    c.AddLoadingSkeleton(3)}
                c.LayoutPage(Sub(p) p.Section(placed))
                Using after = w.Capture()
                    For Each control In placed
                        ' Each control must change more than 20 pixels inside its own bounds; the
                        ' failure message names the control's type.
                        Assert.True(Changed(blank, after, Area(w.Window.Geometry.ControlOuterBoundsPx(control))) > 20, control.GetType().Name)
                    Next
                    ' The callout's surface lies behind its text.
                    Assert.True(Filled(blank, after, Area(w.Window.Geometry.ControlOuterBoundsPx(callout))) > 0.6)
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BannerToneSetsItsColour()
        Using w As New TestWindow()
            Dim banner = w.Window.Controls.AddStatusBanner("Saved", "Stored", DRAVOLIOToastTone.Success,
                                                           Sub(x) x.BoundsLogical = New SKRect(20, 20, 420, 80))
            Dim bannerArea = Area(banner.BoundsLogical)
            ' A pixel counts as red when its red channel exceeds green by more than 50 and blue by
            ' more than 40.
            Dim red = Function(bmp As Bitmap) As Integer
                          Dim n As Integer = 0
                          For y As Integer = bannerArea.Top To bannerArea.Bottom - 1
                              For x As Integer = bannerArea.Left To bannerArea.Right - 1
                                  Dim p = bmp.GetPixel(x, y)
                                  If p.R > p.G + 50 AndAlso p.R > p.B + 40 Then n += 1
                              Next
                          Next
                          Return n
                      End Function
            Using success = w.Capture()
                banner.Tone = DRAVOLIOToastTone.Danger
                Using danger = w.Capture()
                    ' Switching the tone to Danger adds more than 50 red pixels inside the same
                    ' bounds.
                    Assert.True(red(danger) > red(success) + 50)
                End Using
            End Using
        End Using
    End Sub

    ' ---- 17. Notification centre ----

    <Fact>
    Public Sub NotificationCentreTracksUnreadItems()
        Using w As New TestWindow()
            Dim panel = w.Window.Controls.AddNotificationPanel("Inbox", Sub(x) x.BoundsLogical = New SKRect(660, 20, 980, 420))
            Dim changes As Integer = 0
            AddHandler panel.NotificationsChanged, Sub() changes += 1
            Using empty = w.Capture()
                ' AddNotification returns the new row's index, 0 and then 1; both rows start
                ' unread.
                Assert.Equal(0, panel.AddNotification("Backup", "Finished", DRAVOLIOToastTone.Success))
                Assert.Equal(1, panel.AddNotification("Update", "Version 2 is ready"))
                Assert.Equal(2, panel.UnreadCount)
                Using listed = w.Capture()
                    Assert.True(Changed(empty, listed, Area(panel.BoundsLogical)) > 500)
                    panel.MarkRead(0)
                    Assert.Equal(1, panel.UnreadCount)
                    ' A user reads the second row by clicking it; rows are about 77 px apart below the header.
                    OverlayTests.Click(w, New Point(820, 184))
                    ' The click marks row 1 read, which leaves no unread rows.
                    Assert.False(panel.GetNotificationIsUnread(1))
                    Assert.Equal(0, panel.UnreadCount)
                    Using read = w.Capture()
                        Assert.True(Changed(listed, read, Area(panel.BoundsLogical)) > 20)
                    End Using
                End Using
            End Using
            ' Four changes: two adds, MarkRead(0) and the click.
            Assert.Equal(4, changes)
        End Using
    End Sub

    <Fact>
    Public Sub NotificationCentreTooShortForRowsIgnoresClicks()
        Using w As New TestWindow()
            Dim panel = w.Window.Controls.AddNotificationPanel("Inbox", Sub(x) x.BoundsLogical = New SKRect(660, 20, 980, 420))
            panel.AddNotification("Backup", "Finished")
            w.Capture().Dispose()
            ' Shrunk to little more than its header, the panel draws no rows: a click where the first row was reads nothing.
            panel.BoundsLogical = New SKRect(660, 20, 980, 90)
            w.Capture().Dispose()
            ' The point at y 85 lies inside the shrunken panel, but no row is drawn there, so the
            ' unread count stays 1.
            OverlayTests.Click(w, New Point(820, 85))
            Assert.Equal(1, panel.UnreadCount)
        End Using
    End Sub

    <Fact>
    Public Sub NotificationCentreRejectsBadIndexesAndSkipsNoOps()
        Using w As New TestWindow()
            Dim panel = w.Window.Controls.AddNotificationPanel("Inbox")
            Dim changes As Integer = 0
            AddHandler panel.NotificationsChanged, Sub() changes += 1
            ' Clearing an already empty panel raises no NotificationsChanged.
            panel.ClearNotifications()
            panel.AddNotification("A", "first", isUnread:=False)
            panel.AddNotification("B", "second")
            ' Only the first MarkAllRead changes anything. MarkRead(0) hits a row added as read,
            ' and the second MarkAllRead finds nothing unread. With the two adds this makes 3
            ' changes.
            panel.MarkRead(0).MarkAllRead().MarkAllRead()
            Assert.Equal(3, changes)
            ' With two rows, index 2 is out of range, as is -1 for RemoveNotification.
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() panel.MarkRead(2))
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() panel.RemoveNotification(-1))
            ' Removing row 0 shifts "B" to index 0 and raises the fourth change.
            panel.RemoveNotification(0)
            Assert.Equal("B", panel.GetNotificationTitle(0))
            Assert.Equal(4, changes)
        End Using
    End Sub
End Class
