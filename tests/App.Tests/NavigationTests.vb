Imports System.Reflection
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Theming

''' <summary>Pages, navigation widgets, layout, placement and input, containers, command palette, labels.</summary>
Public Class NavigationTests

    ' Pages registered on the window, a bound rail driven by the keyboard switches the page.
    <Fact>
    Public Sub BoundRailNavigatesPagesAndBuildsTheChosenPage()
        Using w As New TestWindow()
            ' built records each page builder as it runs; by the end the home and reports builders
            ' have each run once, home first.
            Dim built As New List(Of String)()
            ' reportsLabel stays Nothing until the reports builder runs, so the later Contains and
            ' bounds checks only pass if that builder actually ran and its label reached the
            ' window.
            Dim reportsLabel As DRAVOLIOLabel = Nothing
            Dim changes As Integer = 0
            Dim pages = w.Window.Pages
            ' Show runs before the rail moves, yet changes ends at 1 after a single move, so the
            ' first page that Show opens raises no CurrentPageChanged.
            AddHandler pages.CurrentPageChanged, Sub() changes += 1
            pages.RegisterPage("home", "Home", Sub(p)
                                                   built.Add("home")
                                                   p.Add(DRAVOLIOLabel.Create("Welcome"))
                                               End Sub)
            ' The two trailing arguments follow the builder; the test later reads "All reports"
            ' back as CurrentPageDescription, and it never checks "Data".
            pages.RegisterPage("reports", "Reports", Sub(p)
                                                         built.Add("reports")
                                                         reportsLabel = DRAVOLIOLabel.Create("Monthly figures")
                                                         p.Add(reportsLabel)
                                                     End Sub, "Data", "All reports")
            Dim rail = w.Window.Controls.AddNavigationRail("Go to")
            ' The rail is bound before Show, and its item keys come out in registration order,
            ' "home" then "reports".
            pages.BindNavigationRail(rail)
            ' Show returns True and opens the first registered page, which is why the rail already
            ' selects "home".
            Assert.True(pages.Show())
            Assert.Equal({"home", "reports"}, rail.GetItemKeys())
            Assert.Equal("home", rail.SelectedItemKey)

            w.Window.Controls.Focus(rail)
            ' Down on the focused rail moves its selection one item, from home to reports, and the
            ' binding turns that into a page change.
            Nav.Key(w, Keys.Down)

            Assert.Equal("reports", pages.CurrentPageId)
            Assert.Equal("Reports", pages.CurrentPageTitle)
            Assert.Equal("All reports", pages.CurrentPageDescription)
            Assert.Equal(1, changes)
            Assert.Equal({"home", "reports"}, built)
            Assert.True(w.Window.Controls.Contains(reportsLabel))
            ' A non-empty outer bounds shows that the label was also placed by layout, not only
            ' added to the collection.
            Assert.False(w.Window.Geometry.ControlOuterBoundsLogical(reportsLabel).IsEmpty)
        End Using
    End Sub

    <Fact>
    Public Sub PagesRejectBadRegistrationsIgnoreUnknownTargetsAndRebuildAPageOnReturn()
        Using w As New TestWindow()
            Dim homeBuilds As Integer = 0
            Dim pages = w.Window.Pages
            pages.RegisterPage("home", "Home", Sub(p)
                                                   homeBuilds += 1
                                                   p.Add(DRAVOLIOLabel.Create("Welcome"))
                                               End Sub)
            pages.RegisterPage("settings", "Settings", Sub(p) p.Add(DRAVOLIOLabel.Create("Options")))
            ' " HOME " clashes with "home", so ids are compared after trimming and without case. A
            ' duplicate gives InvalidOperationException, while a blank title (next line) gives
            ' ArgumentException.
            Assert.Throws(Of InvalidOperationException)(Sub() pages.RegisterPage(" HOME ", "Again", Sub(p) Return))
            Assert.Throws(Of ArgumentException)(Sub() pages.RegisterPage("blank", "  ", Sub(p) Return))
            Dim rail = w.Window.Controls.AddNavigationRail()
            pages.BindNavigationRail(rail)
            pages.Show()
            ' Show builds the home page exactly once.
            Assert.Equal(1, homeBuilds)

            ' An unknown id returns False and leaves the current page as it was.
            Assert.False(pages.NavigateTo("missing"))
            Assert.Equal("home", pages.CurrentPageId)

            ' Ids match without regard to case; the bound rail follows the page it names.
            Assert.True(pages.NavigateTo("SETTINGS"))
            Assert.Equal("settings", rail.SelectedItemKey)
            Assert.True(pages.NavigateTo("home"))
            ' Coming back to home runs its builder a second time, so a page is rebuilt each time
            ' it is entered rather than kept.
            Assert.Equal(2, homeBuilds)
        End Using
    End Sub

    ' Rail, breadcrumb, pagination, tabs, menu bar and stepper follow the keyboard once focused; the wizard shows its current step.
    <Fact>
    Public Sub NavigationWidgetsMoveTheirSelectionFromTheKeyboard()
        Using w As New TestWindow(1000, 760)
            Dim c = w.Window.Controls
            Dim fired As New List(Of String)()
            Dim rail = c.AddNavigationRail("Sections", Sub(r) r.AddItem("a", "Alpha").AddItem("b", "Beta"))
            AddHandler rail.SelectedItemChanged, Sub() fired.Add("rail")
            Dim crumb = c.AddBreadcrumb({"Home", "Library", "Books"})
            AddHandler crumb.SelectedIndexChanged, Sub() fired.Add("crumb")
            Dim pager = c.AddPagination(2, 5)
            AddHandler pager.PageChanged, Sub() fired.Add("pager")
            Dim tabs = c.AddTabControl(Sub(t) t.WithTab("General").WithTab("Advanced"))
            AddHandler tabs.SelectedIndexChanged, Sub() fired.Add("tabs")
            Dim menu = c.AddMenuBar(Sub(m) m.AddAction("File", "Open", "file.open").AddAction("Edit", "Copy", "edit.copy"))
            ' The initial selection is set before the handler is attached, so it adds no "menu"
            ' entry to fired.
            menu.SelectedIndex = 0
            AddHandler menu.SelectedIndexChanged, Sub() fired.Add("menu")
            Dim stepper = c.AddStepper()
            stepper.AddStep("Account")
            stepper.AddStep("Profile")
            AddHandler stepper.CurrentStepChanged, Sub() fired.Add("stepper")
            c.LayoutPage(Sub(p) p.Add(rail).Add(crumb).Add(pager).Add(tabs).Add(menu).Add(stepper))
            ' Taking and disposing a capture lets the window draw once, so every widget has bounds
            ' before any key arrives.
            w.Capture().Dispose()
            ' crumbStart must not be 0 (checked below). Otherwise Home would leave the selection
            ' unchanged and raise no "crumb" event.
            Dim crumbStart = crumb.SelectedIndex

            ' Each key goes only to the widget focused just before it. fired must then hold one
            ' entry per widget in this order, so no key leaks into another widget and none fires
            ' twice.
            c.Focus(rail) : Nav.Key(w, Keys.Down)
            c.Focus(crumb) : Nav.Key(w, Keys.Home)
            c.Focus(pager) : Nav.Key(w, Keys.Right)
            c.Focus(tabs) : Nav.Key(w, Keys.Right)
            c.Focus(menu) : Nav.Key(w, Keys.Right)
            c.Focus(stepper) : Nav.Key(w, Keys.Right)

            Assert.Equal({"rail", "crumb", "pager", "tabs", "menu", "stepper"}, fired)
            Assert.Equal("b", rail.SelectedItemKey)
            Assert.NotEqual(0, crumbStart)
            Assert.Equal("Home", crumb.SelectedText)
            ' The pager starts at page 2 of 5 (AddPagination(2, 5)), and Right moves it one page
            ' forward, to 3.
            Assert.Equal(3, pager.CurrentPage)
            Assert.Equal("Advanced", tabs.SelectedItem.Text)
            Assert.Equal("Edit", menu.GetMenuText(menu.SelectedIndex))
            ' The stepper starts at index 0, and Right advances it to the second step, "Profile".
            Assert.Equal(1, stepper.CurrentIndex)

            ' A click selects a tab; with the pointer left resting on it the window goes idle.
            Dim tabArea = w.Window.Geometry.ControlHitBoundsPx(tabs)
            ' The point sits a quarter of the way across the tab strip at its vertical middle. For
            ' example, Left 0 and Width 800 give x 200, which lies in the left part where
            ' "General" is drawn.
            Dim general As New Point(CInt(tabArea.Left + tabArea.Width / 4), CInt(tabArea.MidY))
            ' GoesIdle receives the resting point and the click as an action. A False result fails
            ' with the message that the window keeps repainting.
            Assert.True(DataPanelsTests.GoesIdle(w, general, Sub() InputDriver.ClickAt(w, general)), "the window keeps repainting")
            Assert.Equal("General", tabs.SelectedItem.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WizardShowsOnlyTheCurrentStepContentAndSkipsDisabledSteps()
        Using w As New TestWindow()
            Dim first = DRAVOLIOLabel.Create("Step one body")
            Dim second = DRAVOLIOLabel.Create("Step two body")
            Dim changes As Integer = 0
            Dim wizard = w.Window.Controls.AddWizard(DRAVOLIOStepperOrientation.Horizontal,
                                                      Sub(z) z.AddStep("One", Nothing, first).AddStep("Two", Nothing, second))
            AddHandler wizard.CurrentStepChanged, Sub() changes += 1
            ' After layout only the current step's content is visible: first is shown and second
            ' is hidden.
            w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(wizard))
            Assert.True(first.Visible)
            Assert.False(second.Visible)

            wizard.MoveNext()
            Assert.Equal(1, wizard.CurrentIndex)
            Assert.False(first.Visible)
            Assert.True(second.Visible)
            ' With two steps, index 1 is the last one, so CanMoveNext turns False.
            Assert.False(wizard.CanMoveNext)
            Assert.Equal(1, changes)

            ' A disabled step cannot be entered; the stepper keeps its place.
            Dim stepper = w.Window.Controls.AddStepper()
            stepper.AddStep("A") : stepper.AddStep("B") : stepper.AddStep("C")
            stepper.SetStepState(1, DRAVOLIOStepperStepState.Disabled)
            ' Step 1 is disabled, so SetCurrentStep(1) is refused without an exception and
            ' CurrentIndex stays 0.
            stepper.SetCurrentStep(1)
            Assert.Equal(0, stepper.CurrentIndex)
            ' MoveNext skips the disabled step 1 and lands on step 2.
            stepper.MoveNext()
            Assert.Equal(2, stepper.CurrentIndex)
        End Using
    End Sub

    <Fact>
    Public Sub MenuBarOpensItsDropDownAndReportsTheChosenCommand()
        Using w As New TestWindow()
            Dim commands As New List(Of String)()
            ' OnCommand passes each chosen command id to commands.Add, so the list records what
            ' the menu ran.
            Dim menu = w.Window.Controls.AddMenuBar(Sub(m) m.AddAction("File", "Open", "file.open").AddAction("File", "Close", "file.close").OnCommand(AddressOf commands.Add))
            w.Window.Controls.LayoutPage(Sub(p) p.Add(menu))
            Dim bar = w.Window.Geometry.ControlOuterBoundsPx(menu)
            ' A 160 by 60 pixel band starting 2 px below the bar, where the drop-down is expected
            ' to appear.
            Dim below As New Rectangle(CInt(bar.Left), CInt(bar.Bottom) + 2, 160, 60)
            Dim before As Integer
            Using bmp = w.Capture()
                ' The pixel 3 px in from the bottom-right corner serves as the background colour.
                ' before counts the pixels in the band that differ from it while the menu is
                ' closed.
                before = TestWindow.CountOtherThan(bmp, bmp.GetPixel(bmp.Width - 3, bmp.Height - 3), below)
            End Using
            menu.SelectedIndex = 0
            menu.ShowSelectedMenu()
            Using bmp = w.Capture()
                ' More than 50 extra differing pixels in the band show that the drop-down was
                ' drawn.
                Assert.True(TestWindow.CountOtherThan(bmp, bmp.GetPixel(bmp.Width - 3, bmp.Height - 3), below) > before + 50)
            End Using

            ' The point is 40 px right of the bar's left edge and 16 px below its bottom, on the
            ' first drop-down item "Open", so "file.open" is reported.
            Nav.ClickAt(w, New Point(CInt(bar.Left) + 40, CInt(bar.Bottom) + 16))
            Assert.Equal({"file.open"}, commands)
        End Using
    End Sub

    ' Under a right-to-left locale the bar runs from its right end: the first menu sits there.
    <Fact>
    Public Sub MenuBarUnderARightToLeftLocaleStartsAtTheRight()
        Dim culture = Threading.Thread.CurrentThread.CurrentUICulture
        ' The UI culture is switched before the window is created so that the window starts
        ' right-to-left. The Finally restores the saved culture so later tests on this thread are
        ' unaffected.
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("ar-SA")
        Try
            Using w As New TestWindow()
                Dim menu = w.Window.Controls.AddMenuBar(Sub(m) m.AddAction("File", "Open", "file.open").AddAction("Edit", "Copy", "edit.copy").AddAction("View", "Zoom", "view.zoom"))
                w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(menu))
                w.Capture().Dispose()
                Dim bar = w.Window.Geometry.ControlHitBoundsPx(menu)
                ' The point is 30 px in from the bar's right end at mid height. In right-to-left
                ' order the first menu, "File", should sit there.
                Nav.ClickAt(w, New Point(CInt(bar.Right) - 30, CInt(bar.MidY)))
                Assert.Equal("File", menu.GetMenuText(menu.SelectedIndex))
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = culture
        End Try
    End Sub

    ' A declarative page stacks its rows; an application surface puts navigation beside the workspace.
    <Fact>
    Public Sub LayoutPageAndApplicationSurfacePlaceTheirRegions()
        Using w As New TestWindow()
            Dim c = w.Window.Controls
            Dim title = DRAVOLIOTitle.Create("Orders")
            Dim go = DRAVOLIOButton.Create("Refresh")
            ' LayoutPage returns True. FillWidth makes the title span the page, so its width
            ' passes 600.
            Assert.True(c.LayoutPage(Sub(p) p.FullWidth(title, DRAVOLIOSize.FillWidth).Add(go)))
            Dim t = w.Window.Geometry.ControlOuterBoundsLogical(title)
            Dim b = w.Window.Geometry.ControlOuterBoundsLogical(go)
            Assert.True(t.Width > 600, "title width " & t.ToString())
            ' Rows stack downward: the button's top is at or below the title's bottom.
            Assert.True(b.Top >= t.Bottom, t.ToString() & " / " & b.ToString())
            Assert.True(c.Contains(title) AndAlso c.Contains(go))

            Dim nav = DRAVOLIOLabel.Create("Navigation")
            Dim body = DRAVOLIOLabel.Create("Workspace")
            ' The application surface replaces the earlier page layout, with the navigation region
            ' to the left of the workspace.
            Assert.True(c.LayoutApplicationSurface(Sub(s) s.Navigation(Sub(p) p.Add(nav)).Workspace(Sub(p) p.Add(body))))
            Dim n = w.Window.Geometry.ControlOuterBoundsLogical(nav)
            Dim m = w.Window.Geometry.ControlOuterBoundsLogical(body)
            Assert.True(n.Right <= m.Left, n.ToString() & " / " & m.ToString())
            ' Controls the previous layout created for itself are released with it.
            Assert.False(c.Contains(title))
            Assert.True(title.IsDisposedInternal)
        End Using
    End Sub

    <Fact>
    Public Sub LayoutKeepsTheProgramsControlsAndSurvivesAFailingBuild()
        Using w As New TestWindow()
            Dim c = w.Window.Controls
            ' mine comes from AddLabel, so the program added it. layoutOwned comes from Create and
            ' only enters the window through the layout.
            Dim mine = c.AddLabel("Added by the program")
            Dim layoutOwned = DRAVOLIOLabel.Create("Made for the layout")
            c.LayoutPage(Sub(p) p.Add(mine).Add(layoutOwned))
            Dim placed = w.Window.Geometry.ControlOuterBoundsLogical(layoutOwned)

            ' The builder's exception reaches the caller unchanged. The earlier layout survives
            ' it: layoutOwned is still present with the same bounds.
            Assert.Throws(Of InvalidOperationException)(Sub() c.LayoutPage(Sub(p) Throw New InvalidOperationException("build failed")))
            Assert.True(c.Contains(layoutOwned))
            Assert.Equal(placed, w.Window.Geometry.ControlOuterBoundsLogical(layoutOwned))
            ' A Nothing builder is rejected with ArgumentNullException.
            Assert.Throws(Of ArgumentNullException)(Sub() c.LayoutPage(Nothing))

            ' A direct removal leaves layout mode: what the layout made goes, what the program added stays.
            Dim other = c.AddLabel("Other")
            c.Remove(other)
            ' layoutOwned is removed and disposed, while mine stays present and undisposed.
            Assert.False(c.Contains(layoutOwned))
            Assert.True(layoutOwned.IsDisposedInternal)
            Assert.True(c.Contains(mine))
            Assert.False(mine.IsDisposedInternal)
        End Using
    End Sub

    ' A gallery with Columns(3) keeps three columns even where its width fits fewer.
    <Fact>
    Public Sub GalleryKeepsItsFixedColumnCountWhenNarrow()
        ' The window is only 400 wide, which is narrow for three large tiles.
        Using w As New TestWindow(400, 600)
            Dim a = DRAVOLIOLabel.Create("A"), b = DRAVOLIOLabel.Create("B")
            w.Window.Controls.LayoutPage(Sub(p) p.Gallery(Sub(g) g.LargeTiles().Columns(3).AddRange(a, b, DRAVOLIOLabel.Create("C"))))
            ' Equal tops for a and b mean they share the first row, so the fixed column count
            ' held.
            Assert.Equal(w.Window.Geometry.ControlOuterBoundsLogical(a).Top, w.Window.Geometry.ControlOuterBoundsLogical(b).Top)
        End Using
    End Sub

    ' Manual placement, geometry, pointer events, focus and removal.
    <Fact>
    Public Sub PlacedControlsTakeClicksAndFocusThroughTheSurface()
        Using w As New TestWindow()
            Dim c = w.Window.Controls
            Dim downs As New List(Of PointF)()
            ' PointerDown reports where each press lands; the test later compares this with the
            ' click point.
            AddHandler w.Window.Input.PointerDown, Sub(x, y, button) downs.Add(New PointF(x, y))
            Dim clicks As Integer = 0
            Dim go = c.AddButton("Go", Sub(b) AddHandler b.Click, Sub() clicks += 1)
            Dim box = c.AddTextBox(String.Empty)
            ' Place takes x, y, width and height in logical units. For example, 40, 80, 160, 40
            ' gives the rectangle left 40, top 80, right 200 (40 + 160), bottom 120 (80 + 40).
            c.Place(go, 40, 80, 160, 40)
            c.Place(box, 40, 150, 260, 36)
            w.Capture().Dispose()

            Dim px = w.Window.Geometry.ControlOuterBoundsPx(go)
            ' Converting to pixels and back gives the logical rectangle again, so the two
            ' conversions are inverses here.
            Assert.Equal(w.Window.Geometry.LogicalToPx(New SKRect(40, 80, 200, 120)), px)
            Assert.Equal(New SKRect(40, 80, 200, 120), w.Window.Geometry.PxToLogical(px))
            Assert.True(w.Window.Geometry.IsUsable(w.Window.Geometry.SurfaceViewportPx()))

            Nav.ClickAt(w, New Point(CInt(px.MidX), CInt(px.MidY)))
            Assert.Equal(1, clicks)
            ' The press is reported exactly once, at the click's own pixel coordinates.
            Assert.Equal(New PointF(CInt(px.MidX), CInt(px.MidY)), downs.Single())

            c.Focus(box)
            ' Characters typed go to whichever control has focus, here the text box.
            Nav.Type(w, "abc")
            Assert.Equal("abc", box.Text)

            c.Remove(go)
            Assert.False(c.Contains(go))
            ' The same click after Remove no longer reaches the button, so clicks stays 1.
            Nav.ClickAt(w, New Point(CInt(px.MidX), CInt(px.MidY)))
            Assert.Equal(1, clicks)
            Assert.Throws(Of ArgumentNullException)(Sub() c.Add(Nothing))
        End Using
    End Sub

    ' Group box, expander, accordion, toolbar, command bar and card.
    <Fact>
    Public Sub ContainersHostChildrenAndReportTheirCommands()
        Using w As New TestWindow(1000, 800)
            Dim c = w.Window.Controls
            Dim toggles As Integer = 0
            Dim check = DRAVOLIOCheckBox.Create("Remember me")
            ' The child rectangle starts at 0,0, yet the test expects the child inside the group's
            ' content area. The rectangle is therefore relative to the group.
            Dim group = c.AddGroupBox("Sign in", Sub(g) g.Add(check, New SKRect(0, 0, 220, 32)))
            ' True makes the expander start expanded, so a single Toggle collapses it and raises
            ' ExpandedChanged once.
            Dim expander = c.AddExpander("More", True)
            Dim expandedChanges As Integer = 0
            AddHandler expander.ExpandedChanged, Sub() expandedChanges += 1
            ' With False, expanding section 1 collapses section 0, so only one section stays open.
            Dim accordion = c.AddAccordion(False)
            accordion.AddSection("First")
            accordion.AddSection("Second")
            Dim toolbarIds As New List(Of String)()
            Dim save As DRAVOLIOButton = Nothing
            Dim share As DRAVOLIOButton = Nothing
            ' AddCommand returns the button it creates; it is kept so Nav.Click can aim at it.
            Dim toolbar = c.AddToolbar(Sub(t) save = t.AddCommand("save", "Save"))
            ' Both bars report into the same list, so its order shows which click produced which
            ' id.
            AddHandler toolbar.ButtonClicked, Sub(s, e) toolbarIds.Add(e.Id)
            Dim commandBar = c.AddCommandBar(Sub(t) share = t.AddCommand("share", "Share"))
            AddHandler commandBar.ButtonClicked, Sub(s, e) toolbarIds.Add(e.Id)
            c.LayoutPage(Sub(p) p.FullWidth(toolbar).FullWidth(commandBar).FullWidth(group).FullWidth(expander).FullWidth(accordion))
            w.Capture().Dispose()

            ' The group box lays its child inside its content area, where it takes clicks.
            Dim content = group.GetContentBoundsLogical()
            Dim childBounds = w.Window.Geometry.ControlOuterBoundsLogical(check)
            Assert.True(content.Contains(childBounds.MidX, childBounds.MidY), content.ToString() & " / " & childBounds.ToString())
            Nav.Click(w, check)
            Assert.True(check.Checked)

            expander.Toggle()
            Assert.False(expander.IsExpanded)
            Assert.Equal(1, expandedChanges)

            accordion.ExpandSection(0)
            accordion.ExpandSection(1)
            Assert.False(accordion.GetSection(0).IsExpanded)
            Assert.Equal(1, accordion.ExpandedIndex)

            Nav.Click(w, save)
            Nav.Click(w, share)
            Assert.Equal({"save", "share"}, toolbarIds)
        End Using
    End Sub

    ' The card is a WinForms control of its own; its size intent seeds the form's layout size, and on a form it
    ' paints its surface with the content placed in it on top, as the screen shows.
    <Fact>
    Public Sub CardTakesItsWinFormsSizeFromItsSizeIntent()
        Using compact = DRAVOLIOCard.Create(), large = DRAVOLIOCard.Create(),
              form As New Form() With {.ClientSize = New Size(600, 400), .StartPosition = FormStartPosition.Manual, .BackColor = Color.White}
            compact.WithSize(DRAVOLIOSize.Compact)
            large.WithSize(DRAVOLIOSize.Large)
            Assert.True(compact.Width > 0 AndAlso compact.Height > 0, compact.Size.ToString())
            ' The Large card covers more area than the Compact one.
            Assert.True(large.Width * large.Height > compact.Width * compact.Height, compact.Size.ToString() & " / " & large.Size.ToString())

            Dim content As New Label() With {.Text = "Card content", .AutoSize = True, .Location = New Point(24, 24), .BackColor = Color.White}
            large.Controls.Add(content)
            large.Location = New Point(20, 20)
            form.Controls.Add(large)
            form.Show()
            ' Pumping messages with short sleeps gives the form time to show and paint before its
            ' pixels are read.
            For i = 1 To 10
                TestWindow.Pump()
                Threading.Thread.Sleep(20)
            Next
            Using shot As New Bitmap(form.ClientSize.Width, form.ClientSize.Height)
                Using g = Graphics.FromImage(shot)
                    ' CopyFromScreen reads real screen pixels, so the form must be visible and
                    ' uncovered at this moment.
                    g.CopyFromScreen(form.PointToScreen(Point.Empty), Point.Empty, shot.Size)
                End Using
                ' Below the content the card's own surface shows: nothing of the form's white or of an error cross.
                Dim surface = Rectangle.FromLTRB(large.Left + 24, large.Top + content.Bottom + 8, large.Right - 24, large.Bottom - 24)
                ' No pixel may be pure white, and none may be strongly red with little green.
                Assert.Equal(0, CountMatching(shot, surface, Function(c) c.ToArgb() = Color.White.ToArgb() OrElse (c.R > 200 AndAlso c.G < 60)))
                ' The content is drawn over the surface: its white background and its dark text.
                Dim label As New Rectangle(large.Left + content.Left, large.Top + content.Top, content.Width, content.Height)
                Assert.True(CountMatching(shot, label, Function(c) c.ToArgb() = Color.White.ToArgb()) > 0)
                ' Pixels with brightness below 0.3 are the label's dark text.
                Assert.True(CountMatching(shot, label, Function(c) c.GetBrightness() < 0.3) > 0)
            End Using
        End Using
    End Sub

    Private Shared Function CountMatching(bmp As Bitmap, area As Rectangle, test As Func(Of Color, Boolean)) As Integer
        ' For each column x, the rows y whose pixel passes are counted, and the column counts are
        ' summed. A 2 by 3 area tests 6 pixels. The area must lie inside the bitmap, or GetPixel
        ' throws.
        Return Enumerable.Range(area.Left, area.Width).Sum(Function(x) Enumerable.Range(area.Top, area.Height).Count(Function(y) test(bmp.GetPixel(x, y))))
    End Function

    ' The command palette filters what is typed and runs the chosen command on Enter.
    <Fact>
    Public Sub CommandPaletteFiltersTypedTextAndRunsTheSelectedCommand()
        Using w As New TestWindow()
            Dim ran As New List(Of String)()
            Dim palette = w.Window.Controls.AddCommandPalette("Commands", Sub(p)
                                                                                p.AddCommand("file.open", "Open file", Sub() ran.Add("open"))
                                                                                p.AddCommand("file.export", "Export report", Sub() ran.Add("export"))
                                                                                ' The last argument is the guard. It always returns
                                                                                ' False, so "Quit" can be selected but never run.
                                                                                p.AddCommand("app.quit", "Quit", Sub() ran.Add("quit"), Function() False)
                                                                            End Sub)
            w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(palette))
            Assert.Equal(3, palette.CommandCount)

            w.Window.Controls.Focus(palette)
            ' Typing "expo" leaves only "Export report" among the results and selects it.
            Nav.Type(w, "expo")
            Assert.Equal("expo", palette.Query)
            Assert.Equal(1, palette.ResultCount)
            Assert.Equal("file.export", palette.SelectedCommandId)
            ' Enter runs the selected command's action once.
            Nav.Key(w, Keys.Enter)
            Assert.Equal({"export"}, ran)

            ' A command whose guard refuses does not run.
            palette.Query = "quit"
            Assert.Equal("app.quit", palette.SelectedCommandId)
            ' ExecuteSelectedCommand returns False when the guard refuses.
            Assert.False(palette.ExecuteSelectedCommand())
            Assert.Equal({"export"}, ran)
            ' A blank id is rejected with ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() palette.AddCommand(" ", "Blank", Sub() Return))
        End Using
    End Sub

    ' A label and a title draw their text, and a new text redraws them.
    <Fact>
    Public Sub LabelsAndTitlesDrawTheirText()
        Using w As New TestWindow()
            Dim title = w.Window.Controls.AddTitle("Quarterly report")
            Dim label = w.Window.Controls.AddLabel("Revenue grew in every region")
            w.Window.Controls.LayoutPage(Sub(p) p.FullWidth(title).FullWidth(label))
            Dim titleArea = Area(w, title)
            Dim labelArea = Area(w, label)
            Dim inkTitle, inkLabel As Integer
            Using bmp = w.Capture()
                ' The pixel 3 px in from the bottom-right corner is taken as the background
                ' colour.
                Dim back = bmp.GetPixel(bmp.Width - 3, bmp.Height - 3)
                inkTitle = TestWindow.CountOtherThan(bmp, back, titleArea)
                inkLabel = TestWindow.CountOtherThan(bmp, back, labelArea)
            End Using
            ' More than 20 non-background pixels in each control's area mean its text was drawn.
            Assert.True(inkTitle > 20, "title ink " & inkTitle)
            Assert.True(inkLabel > 20, "label ink " & inkLabel)

            label.Text = String.Empty
            title.Text = "Q"
            Using bmp = w.Capture()
                Dim back = bmp.GetPixel(bmp.Width - 3, bmp.Height - 3)
                ' The emptied label keeps under a quarter of its former ink. The title, cut to one
                ' letter, keeps less ink than before.
                Assert.True(TestWindow.CountOtherThan(bmp, back, labelArea) < inkLabel \ 4)
                Assert.True(TestWindow.CountOtherThan(bmp, back, titleArea) < inkTitle)
            End Using
        End Using
    End Sub

    Private Shared Function Area(w As TestWindow, control As DRAVOLIOControlBase) As Rectangle
        ' CInt rounds each pixel edge to the nearest integer, with halves going to the even one
        ' (for example 10.5 becomes 10).
        Dim r = w.Window.Geometry.ControlOuterBoundsPx(control)
        Return New Rectangle(CInt(r.Left), CInt(r.Top), CInt(r.Width), CInt(r.Height))
    End Function

End Class

''' <summary>Feeds WinForms mouse and key events to the SDK surface, as a user's input arrives.</summary>
Friend Module Nav

    Friend Sub Raise(form As Form, name As String, e As EventArgs)
        ' name is the On... handler to invoke; TestWindow.RaiseOnSurface passes the event
        ' arguments to it.
        TestWindow.RaiseOnSurface(form, name, e)
    End Sub

    Friend Sub ClickAt(w As TestWindow, p As Point)
        ClickAt(w.Form, p)
    End Sub

    Friend Sub ClickAt(form As Form, p As Point)
        ' Move, press and release at one point in that order, as a real click arrives. The final
        ' Pump lets queued work finish before the caller asserts.
        Raise(form, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, 0))
        Raise(form, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0))
        Raise(form, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0))
        TestWindow.Pump()
    End Sub

    Friend Sub Click(w As TestWindow, control As DRAVOLIOControlBase)
        ' Clicks the centre of the control's hit bounds.
        Dim r = w.Window.Geometry.ControlHitBoundsPx(control)
        ClickAt(w, New Point(CInt(r.MidX), CInt(r.MidY)))
    End Sub

    Friend Sub Key(w As TestWindow, k As Keys)
        ' Key down then up, followed by a Pump so the widget has reacted before the caller checks
        ' it.
        Raise(w.Form, "OnKeyDown", New KeyEventArgs(k))
        Raise(w.Form, "OnKeyUp", New KeyEventArgs(k))
        TestWindow.Pump()
    End Sub

    Friend Sub Type(w As TestWindow, text As String)
        For Each ch In text
            ' Only KeyPress is raised, once per character, with no key down or up, and a single
            ' Pump follows the whole string.
            Raise(w.Form, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
        TestWindow.Pump()
    End Sub
End Module
