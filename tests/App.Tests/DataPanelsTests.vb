Imports System.IO
Imports ZenleNor.Components

''' <summary>Data display: filters, transfer list, tiles and carousel, image viewer, avatars, master-detail.</summary>
Public Class DataPanelsTests
    <Fact>
    Public Sub FilterBuilderEditsRulesByKeyboardAndAppliedFiltersBarRemovesAClickedChip()
        Using w As New TestWindow()
            ' The builder starts with one rule. RulesChanged is subscribed only afterwards, so
            ' this starting rule is not counted.
            Dim builder = w.Window.Controls.AddFilterBuilder({DRAVOLIOFilterRule.Create("Name", DRAVOLIOFilterOperator.Contains, "an")})
            DataTests.Show(w, builder)
            Dim changes As Integer = 0
            AddHandler builder.RulesChanged, Sub(s, e) changes += 1
            w.Window.Controls.Focus(builder)
            ' Insert adds a second rule at index 1, selects it, and gives it the Contains
            ' operator, so the count goes from 1 to 2.
            DataTests.Key(w, Keys.Insert)
            Assert.Equal(2, builder.RuleCount)
            Assert.Equal(1, builder.SelectedRuleIndex)
            Assert.Equal(DRAVOLIOFilterOperator.Contains, builder.SelectedRule.FilterOperator)
            ' Up moves the selection back to the first rule and Delete removes it. That leaves the
            ' inserted rule, whose field is "Field", and makes two changes: one insert and one
            ' delete.
            DataTests.Key(w, Keys.Up)
            DataTests.Key(w, Keys.Delete)
            Assert.Equal(1, builder.RuleCount)
            Assert.Equal("Field", builder.Rules(0).FieldName)
            Assert.Equal(2, changes)
            ' Removed before the bar is placed at the same bounds by Show.
            w.Window.Controls.Remove(builder)

            Dim bar = w.Window.Controls.AddAppliedFiltersBar("Filters", "My view", Sub(b)
                                                                                     b.AddFilter("Status", "is", "Open")
                                                                                     b.AddFilter("Owner", "is", "Ada")
                                                                                 End Sub)
            DataTests.Show(w, bar, 800, 200)
            ' The display text joins the field, the operator and the value with single spaces.
            Assert.Equal("Status is Open", bar.GetFilterDisplayText(0))
            Dim removed As DRAVOLIOAppliedFilterRemoveRequestedEventArgs = Nothing
            AddHandler bar.FilterRemoveRequested, Sub(s, e) removed = e
            ' The chips' close boxes are placed by the last paint; read where they went to click one.
            Dim hits = DirectCast(DataTests.MemberOf(bar, "_chipHits"), IList)
            ' hits(1) is the second chip, "Owner is Ada". Clicking the centre of its close box
            ' must report index 1 and leave only the first chip's label.
            Dim close = DirectCast(DataTests.MemberOf(hits(1), "CloseRect"), SKRect)
            DataTests.Click(w, close.MidX, close.MidY)
            Assert.NotNull(removed)
            Assert.Equal(1, removed.Index)
            Assert.Equal({"Status is Open"}, bar.GetFilterLabels())
        End Using
    End Sub

    <Fact>
    Public Sub TransferListMovesItemsByKeyboard()
        Using w As New TestWindow()
            ' The first array fills the available side and the second fills the selected side.
            Dim transfer = w.Window.Controls.AddTransferList({"Alpha", "Beta", "Gamma"}, {"Delta"})
            DataTests.Show(w, transfer)
            Dim transfers As Integer = 0
            AddHandler transfer.ItemsTransferred, Sub(s, e) transfers += 1
            ' The selection is set directly to Alpha. Down moves it to Beta, and Right then
            ' appends Beta to the selected side, selects it there at index 1, and clears the
            ' available selection to -1.
            transfer.AvailableSelectedIndex = 0
            w.Window.Controls.Focus(transfer)
            DataTests.Key(w, Keys.Down)
            DataTests.Key(w, Keys.Right)
            Assert.Equal({"Alpha", "Gamma"}, transfer.AvailableItems)
            Assert.Equal({"Delta", "Beta"}, transfer.SelectedItems)
            Assert.Equal(1, transfer.SelectedSelectedIndex)
            Assert.Equal(-1, transfer.AvailableSelectedIndex)

            ' Up moves the selected-side selection from Beta to Delta at index 0, and Left appends
            ' Delta to the end of the available side.
            DataTests.Key(w, Keys.Up)
            DataTests.Key(w, Keys.Left)
            Assert.Equal({"Alpha", "Gamma", "Delta"}, transfer.AvailableItems)
            ' The remaining available items are appended in their order after Beta. The count of
            ' three shows one ItemsTransferred per move call, two by key and this one, not one per
            ' item.
            transfer.MoveAllToTarget()
            Assert.Equal(0, transfer.AvailableCount)
            Assert.Equal({"Beta", "Alpha", "Gamma", "Delta"}, transfer.SelectedItems)
            Assert.Equal(3, transfers)
        End Using
    End Sub

    <Fact>
    Public Sub TileBoxSelectsAClickedTileAndCarouselSteps()
        Using w As New TestWindow()
            Dim clicked As Integer = -1
            Dim tiles = w.Window.Controls.AddTileBox(Sub(t)
                                                         For Each name In {"One", "Two", "Three"}
                                                             ' With takeOwnership set, each bitmap is handed to
                                                             ' the tile box, and the test never disposes them
                                                             ' itself.
                                                             t.AddItem(name, "tile", New SKBitmap(32, 32), takeOwnership:=True)
                                                         Next
                                                     End Sub)
            AddHandler tiles.ItemClicked, Sub(s, e) clicked = e.Index
            DataTests.Show(w, tiles)
            ' Show puts the box's top-left corner at (20,20), so (60,60) lands in the first tile.
            ' The first click selects tile 0 and raises ItemClicked; a second click on the same
            ' tile clears the selection to -1.
            DataTests.Click(w, 60, 60)
            Assert.Equal(0, clicked)
            Assert.Equal("One", tiles.SelectedItem.Title)
            DataTests.Click(w, 60, 60)
            Assert.Equal(-1, tiles.SelectedIndex)
            w.Window.Controls.Remove(tiles)

            Dim carousel = w.Window.Controls.AddContentCarousel("News", Sub(c)
                                                                            c.AddItem("a", "First").AddItem("b", "Second").AddItem("c", "Third")
                                                                        End Sub)
            DataTests.Show(w, carousel)
            w.Window.Controls.Focus(carousel)
            ' Right steps from "a" to "b" and End jumps to the last item, "c". With looping turned
            ' on, MoveNext then wraps around to "a".
            DataTests.Key(w, Keys.Right)
            Assert.Equal("b", carousel.SelectedItemKey)
            DataTests.Key(w, Keys.End)
            carousel.IsLooping = True
            carousel.MoveNext()
            Assert.Equal("a", carousel.SelectedItemKey)
        End Using
    End Sub

    <Fact>
    Public Sub TileBoxReplaceItemsKeepsTheTilesAndPicturesItIsGiven()
        Using w As New TestWindow()
            Dim tiles = w.Window.Controls.AddTileBox(Sub(t)
                                                         For Each name In {"One", "Two", "Three"}
                                                             t.AddItem(name, "tile", New SKBitmap(32, 32), takeOwnership:=True)
                                                         Next
                                                     End Sub)
            DataTests.Show(w, tiles)
            ' Where is lazy, so ReplaceItems enumerates its own Items while replacing them. The
            ' two surviving item objects must keep their order and their bitmaps, and must still
            ' be hit by a click.
            tiles.ReplaceItems(tiles.Items.Where(Function(i) i.Title <> "Two"))
            Assert.Equal({"One", "Three"}, tiles.Items.Select(Function(i) i.Title))
            Assert.NotNull(tiles.Items(0).GetBitmap())
            DataTests.Click(w, 60, 60)
            Assert.Equal("One", tiles.SelectedItem.Title)
        End Using
    End Sub

    <Fact>
    Public Sub ImageViewerExportsTheRotatedImageAsPngJpegAndWebp()
        ' A fresh folder under the temp path for each run; the Finally block deletes it even when
        ' an assert fails.
        Dim dir = Path.Combine(Path.GetTempPath(), "datatests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Using w As New TestWindow()
                ' Left half red, right half blue; a right turn puts red on top.
                Dim source As New SKBitmap(40, 20)
                Using canvas As New SKCanvas(source)
                    canvas.Clear(SKColors.Blue)
                    Using paint As New SKPaint() With {.Color = SKColors.Red}
                        canvas.DrawRect(New SKRect(0, 0, 20, 20), paint)
                    End Using
                End Using
                Dim viewer = w.Window.Controls.AddImageViewer("Photo", Nothing, Sub(v) v.SetImage(source, takeOwnership:=True))
                DataTests.Show(w, viewer)
                ' A right turn makes the 40x20 image 20x40. The red left half becomes rows 0 to 19
                ' and the blue half rows 20 to 39, so (10,5) samples red and (10,35) samples blue.
                viewer.RotateRight()
                Assert.Equal(90, viewer.RotationDegrees)
                Dim exported As Integer = 0
                AddHandler viewer.ImageExported, Sub(s, e) exported += 1

                For Each kind In {DRAVOLIOImageExportFormat.Png, DRAVOLIOImageExportFormat.Jpeg, DRAVOLIOImageExportFormat.Webp}
                    Dim file = Path.Combine(dir, "out." & kind.ToString().ToLowerInvariant())
                    Assert.True(viewer.ExportTransformedImage(file, kind, 90), kind.ToString())
                    ' SKCodec.Create returns Nothing for data it cannot recognise, so this checks
                    ' that the exported file is a readable image.
                    Using codec = SKCodec.Create(file)
                        Assert.NotNull(codec)
                        Using decoded = SKBitmap.Decode(file)
                            Assert.Equal(20, decoded.Width)
                            Assert.Equal(40, decoded.Height)
                            Dim top = decoded.GetPixel(10, 5)
                            Dim bottom = decoded.GetPixel(10, 35)
                            ' The loose bounds (above 200, below 60) leave room for colour shifts
                            ' from lossy JPEG and WebP encoding.
                            Assert.True(top.Red > 200 AndAlso top.Blue < 60, kind.ToString() & " top " & top.ToString())
                            Assert.True(bottom.Blue > 200 AndAlso bottom.Red < 60, kind.ToString() & " bottom " & bottom.ToString())
                        End Using
                    End Using
                Next
                ' Three successful exports raise exactly three ImageExported events.
                Assert.Equal(3, exported)
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AvatarsDeriveInitialsAndReportClicks()
        Using w As New TestWindow()
            Dim avatar = w.Window.Controls.AddAvatar("ada lovelace")
            ' The initials are the first letters of the two words, upper-cased: "ada lovelace"
            ' gives "AL".
            Assert.Equal("AL", avatar.Initials)
            Dim clicks As Integer = 0
            AddHandler avatar.Clicked, Sub(s, e) clicks += 1
            DataTests.Show(w, avatar, 64, 64)
            ' Show places the 64x64 avatar from (20,20) to (84,84), so (52,52) is its centre.
            DataTests.Click(w, 52, 52)
            Assert.Equal(1, clicks)
            w.Window.Controls.Remove(avatar)

            Dim group = w.Window.Controls.AddAvatarGroup(Nothing, Sub(g)
                                                                      g.AddAvatar("Ann Lee").AddAvatar("Bo Chen").AddAvatar("Cy Diaz")
                                                                  End Sub)
            DataTests.Show(w, group, 300, 64)
            Dim groupClicks As Integer = 0
            AddHandler group.AvatarClicked, Sub(s, e) groupClicks += 1
            w.Window.Controls.Focus(group)
            ' End selects the last avatar, Cy Diaz, whose initials are "CD". Enter then raises
            ' AvatarClicked for it once.
            DataTests.Key(w, Keys.End)
            Assert.Equal("CD", group.GetAvatar(group.SelectedIndex).Initials)
            DataTests.Key(w, Keys.Enter)
            Assert.Equal(1, groupClicks)

            ' Seven avatars, four shown: a click on the "+3" chip opens the overflow; with the pointer resting on the chip the
            ' window then goes idle.
            group.WithMaxVisible(4).AddAvatar("Di Eng").AddAvatar("Ed Fox").AddAvatar("Flo Gu").AddAvatar("Gus Ho")
            Using shown = DataTests.Show(w, group, 300, 64)
                ' The same point is used to click and to rest the pointer, so the chip stays
                ' hovered while GoesIdle counts the paints that follow.
                Assert.True(GoesIdle(w, New Point(176, 52), Sub() DataTests.Click(w, 176, 52)), "the window keeps repainting")
                Using opened = w.Capture()
                    ' The area starts at y 80, just above the group's bottom edge at y 84. A
                    ' change there comes from what the click opened below the group, compared
                    ' against the capture taken before the click.
                    Assert.True(OverlayTests.Changed(shown, opened, New Rectangle(100, 80, 300, 200)) > 300, "the overflow opens")
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>True when, after the user's action with the pointer resting at the point, no paint follows once the
    ''' window's messages are handled. After 200 paints the pointer leaves the window, so that a surface that keeps
    ''' repainting lets DoEvents return and the test fails instead of hanging. The pointer is put back afterwards.</summary>
    Friend Shared Function GoesIdle(w As TestWindow, restAt As Point, action As Action) As Boolean
        ' Works on the WinForms surface control that the test window hosts; its Paint events are
        ' what get counted.
        Dim surface = TestWindow.FindSurface(w.Form)
        ' Saved so the Finally block can put the pointer back.
        Dim before = Cursor.Position
        Cursor.Position = surface.PointToScreen(restAt)
        Dim paints As Integer = 0
        ' Counts every paint. On the 200th paint it moves the pointer 5 pixels past the surface's
        ' bottom-right corner, which ends a hover that keeps the surface repainting.
        Dim count As PaintEventHandler = Sub(s, e)
                                             paints += 1
                                             If paints = 200 Then Cursor.Position = surface.PointToScreen(New Point(surface.Width + 5, surface.Height + 5))
                                         End Sub
        AddHandler surface.Paint, count
        Try
            action()
            ' The count is captured once input has settled. The 20 rounds of DoEvents, about 200
            ' ms, must add no paint. Reaching 200 paints means the pointer was moved away, so the
            ' result is then False.
            InputDriver.Settle(w)
            Dim settled = paints
            For i = 1 To 20
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next
            Return paints < 200 AndAlso paints = settled
        Finally
            ' The handler is removed and the pointer restored in Finally, so a throwing action
            ' leaves no counter attached and no pointer moved.
            RemoveHandler surface.Paint, count
            Cursor.Position = before
        End Try
    End Function

    <Fact>
    Public Sub MasterDetailViewFollowsTheKeyboardSelection()
        Using w As New TestWindow()
            Dim view = w.Window.Controls.AddMasterDetailView("Orders", Sub(v)
                                                                           v.AddItem("o1", "Order 1", "new", "Order one", "Two items")
                                                                           v.AddItem("o2", "Order 2", "paid", "Order two", "One item")
                                                                       End Sub)
            ' A hash of the first paint, compared at the end to show that the surface repainted
            ' for the new selection.
            Dim before = DataTests.Hash(DataTests.Show(w, view))
            ' The first item is selected as soon as the view is built.
            Assert.Equal("o1", view.SelectedItemKey)
            Dim changes As Integer = 0
            AddHandler view.SelectedItemChanged, Sub(s, e) changes += 1
            w.Window.Controls.Focus(view)
            DataTests.Key(w, Keys.Down)
            Assert.Equal("o2", view.SelectedItemKey)
            Assert.Equal(1, changes)
            Assert.NotEqual(before, DataTests.Hash(w.Capture()))
        End Using
    End Sub
    <Fact>
    Public Sub ImageViewerExportRefusesWithoutImageOrFolderAndAppliesFlips()
        Dim dir = Path.Combine(Path.GetTempPath(), "datatests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Using w As New TestWindow()
                Dim viewer = w.Window.Controls.AddImageViewer()
                Dim requested As Integer = 0
                Dim exported As Integer = 0
                AddHandler viewer.ExportRequested, Sub(s, e) requested += 1
                AddHandler viewer.ImageExported, Sub(s, e) exported += 1
                ' With no image, the export returns False before ExportRequested is raised.
                Assert.False(viewer.ExportTransformedImage(Path.Combine(dir, "none.png")))
                Assert.Equal(0, requested)

                Dim source As New SKBitmap(40, 20)
                Using canvas As New SKCanvas(source)
                    canvas.Clear(SKColors.Blue)
                    Using paint As New SKPaint() With {.Color = SKColors.Red}
                        canvas.DrawRect(New SKRect(0, 0, 20, 20), paint)
                    End Using
                End Using
                viewer.SetImage(source, takeOwnership:=True)
                ' With an image but a folder that does not exist, ExportRequested is raised once.
                ' The export still returns False, raises no ImageExported, and neither the folder
                ' nor the file is created.
                Assert.False(viewer.ExportTransformedImage(Path.Combine(dir, "missing", "x.png")))
                Assert.Equal(1, requested)
                Assert.Equal(0, exported)
                Assert.False(File.Exists(Path.Combine(dir, "missing", "x.png")))

                ' A horizontal flip puts red on the right; a left turn then puts it on top.
                viewer.FlipHorizontal()
                ' Each transformed bitmap is a separate result that this test disposes through
                ' Using.
                Using flipped = viewer.CreateTransformedBitmap()
                    Assert.Equal(SKColors.Blue, flipped.GetPixel(5, 10))
                    Assert.Equal(SKColors.Red, flipped.GetPixel(35, 10))
                End Using
                ' After the flip, red is on the right. A left turn moves the right side to the
                ' top, so the 40x20 image becomes 20x40 with red at (10,5).
                viewer.RotateLeft()
                Using turned = viewer.CreateTransformedBitmap()
                    Assert.Equal(20, turned.Width)
                    Assert.Equal(40, turned.Height)
                    Assert.Equal(SKColors.Red, turned.GetPixel(10, 5))
                End Using
                ' ResetView clears both the rotation and the flip.
                viewer.ResetView()
                Assert.Equal(0, viewer.RotationDegrees)
                Assert.False(viewer.FlippedHorizontal)
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
