Imports System.IO
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Layout
Imports ZenleNor.RuntimeSettings
Imports ZenleNor.Theming
Imports ZenleNor.WinForms

''' <summary>Finds, paints and clicks the SDK surface of a form (also used by StartTests).</summary>
Friend Module ShellSurface

    ''' <summary>
    ''' Renders the control into a new bitmap of exactly its own size, so bitmap pixel coordinates
    ''' equal surface client coordinates. The caller owns the returned bitmap and must dispose it. A
    ''' zero width or height makes the Bitmap constructor throw.
    ''' </summary>
    Friend Function Draw(surface As Control) As Bitmap
        Dim bmp As New Bitmap(surface.Width, surface.Height)
        surface.DrawToBitmap(bmp, New Rectangle(0, 0, surface.Width, surface.Height))
        Return bmp
    End Function

    ''' <summary>A left click at a surface point, raised as the surface's own mouse events.</summary>
    Friend Sub Click(form As Form, x As Integer, y As Integer)
        ' The three handler names run in the order a real click produces them: a hover move, then
        ' a press, then a release, all at the same point.
        For Each name As String In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            ' The move carries no button and a click count of 0. The press and release carry the
            ' left button with a count of 1. The last argument is a wheel delta of 0.
            Dim e As New MouseEventArgs(If(name = "OnMouseMove", MouseButtons.None, MouseButtons.Left), If(name = "OnMouseMove", 0, 1), x, y, 0)
            TestWindow.RaiseOnSurface(form, name, e)
        Next
        ' Pumping once after the whole sequence means callers only capture or assert after
        ' anything the click queued has been processed.
        TestWindow.Pump()
    End Sub

    ''' <summary>Dark pixels (text, icons) in the area.</summary>
    Friend Function Ink(bmp As Bitmap, area As Rectangle) As Integer
        ' Counts pixels whose red channel is below 150, so dark text and icons count and light
        ' backgrounds do not. Only red is tested, so any colour with little red also counts.
        Dim n As Integer = 0
        ' The area is half-open: Bottom and Right are excluded. For example, Rectangle(18, 20, 16,
        ' 8) scans x 18..33 and y 20..27, which is 128 pixels. An empty area returns 0, and an
        ' area reaching outside the bitmap makes GetPixel throw.
        For y As Integer = area.Top To area.Bottom - 1
            For x As Integer = area.Left To area.Right - 1
                If bmp.GetPixel(x, y).R < 150 Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>The blue-grey top bar tint (plain white or grey gives False).</summary>
    Friend Function IsBarTinted(c As Color) As Boolean
        ' Converting to Integer before subtracting lets the difference go negative instead of
        ' failing on Byte arithmetic. For example, R=200, B=180 gives -20 and so False, while
        ' R=220, B=235 gives 15 and so True. White and neutral greys give 0.
        Return CInt(c.B) - CInt(c.R) >= 10
    End Function
End Module

''' <summary>
''' Each fact builds its own window inside a Using block, so every form and SDK window is closed
''' even when an assertion fails. Pixel coordinates below assume the default size profile and the
''' layout that TestWindow gives.
''' </summary>
Public Class ShellTests

    ' Layout of the top bar menu at the default size profile: menu button centre, first and second item rows.
    Private Const MenuButtonX As Integer = 26, MenuButtonY As Integer = 24, FirstItemY As Integer = 66, SecondItemY As Integer = 94

    ''' <summary>Serves one Lottie document as an embedded resource, as a program assembly would.</summary>
    Private NotInheritable Class LottieResourceAssembly
        Inherits Reflection.Assembly
        ''' <summary>
        ''' Only this member is overridden. Every call returns a fresh MemoryStream, so each reader
        ''' gets its own position.
        ''' </summary>
        Public Overrides Function GetManifestResourceStream(name As String) As Stream
            ' Any name other than exactly "menu.json" yields Nothing, as for a missing resource.
            If name <> "menu.json" Then Return Nothing
            ' A minimal 24x24 document of 60 frames at 30 fps (two seconds) with an empty layer
            ' list, so it has nothing to draw.
            Return New MemoryStream(Text.Encoding.UTF8.GetBytes("{""v"":""5.7"",""fr"":30,""ip"":0,""op"":60,""w"":24,""h"":24,""layers"":[]}"))
        End Function
    End Class

    ' ── Start the SDK on a Form ────────────────────────────────────────────────────────────────
    <Fact>
    Public Sub AttachWindowConfiguresTheWindowAndClosingTheFormEndsIt()
        ' A manual start position keeps the form where it is created. The 800x500 client size is
        ' checked against the surface size below.
        Using form As New Form() With {.ClientSize = New Size(800, 500), .StartPosition = FormStartPosition.Manual}
            form.Show()
            ' Captured by the configure callback, to prove that the callback receives the same
            ' instance AttachWindow returns.
            Dim configured As DRAVOLIOApplicationWindow = Nothing
            Dim window = DRAVOLIOApplication.AttachWindow(form, configure:=Sub(w) configured = w)
            ' The message pump must run before the surface can be searched for and measured.
            TestWindow.Pump()

            Assert.Same(window, configured)
            Dim surface = TestWindow.FindSurface(form)
            Assert.NotNull(surface)
            ' The surface fills the whole client area of the form.
            Assert.Equal(form.ClientSize, surface.Size)

            ' Closing the form alone ends the window; no explicit dispose call is made.
            form.Close()
            TestWindow.Pump()
            Assert.True(window.IsDisposed)
            ' A lambda is needed because Assert.Throws must evaluate the property itself. After
            ' disposal, reading Presentation throws.
            Assert.Throws(Of ObjectDisposedException)(Function() window.Presentation)
        End Using
    End Sub

    <Fact>
    Public Sub AttachWindowThatFailsInConfigureLeavesNoWindowOnTheForm()
        Using form As New Form()
            form.Show()
            Dim configured As DRAVOLIOApplicationWindow = Nothing
            ' The exception thrown inside configure reaches the caller unchanged, with both its
            ' type and its message kept.
            Dim ex = Assert.Throws(Of InvalidOperationException)(
                Function() DRAVOLIOApplication.AttachWindow(form, configure:=Sub(w)
                                                                                 configured = w
                                                                                 Throw New InvalidOperationException("configure failed")
                                                                             End Sub))
            Assert.Equal("configure failed", ex.Message)
            ' The callback ran before it threw, so configured is not Nothing. Its disposal shows
            ' that the half-built window was torn down.
            Assert.True(configured.IsDisposed)
            Assert.Null(TestWindow.FindSurface(form))

            ' The form can still be joined afterwards.
            Dim window = DRAVOLIOApplication.AttachWindow(form)
            ' A second attach to the same form succeeds, so the failed attempt left nothing behind
            ' that blocks it.
            Assert.False(window.IsDisposed)
            Assert.NotNull(TestWindow.FindSurface(form))
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationRefreshRepaintsEveryWindow()
        ' The first window comes with its own application; the plain second form is then joined to
        ' that same application through CreateWindow.
        Using first As New TestWindow(), second As New Form()
            second.Show()
            first.App.CreateWindow(second)
            Dim paints As New Dictionary(Of Form, Integer) From {{first.Form, 0}, {second, 0}}
            For Each f In paints.Keys.ToList()
                Dim owner = f
                ' Each handler increments the counter of the form its surface belongs to.
                AddHandler TestWindow.FindSurface(owner).Paint, Sub(s, e) paints(owner) += 1
            Next
            ' Paints from showing and attaching are let through first. The counters are then
            ' zeroed, so only paints caused by Refresh are counted.
            TestWindow.Pump()
            paints(first.Form) = 0
            paints(second) = 0

            first.App.Refresh()
            TestWindow.Pump()
            ' On failure the message lists both counts, for example "3,0" when the second window
            ' was not repainted.
            Assert.True(paints(first.Form) > 0 AndAlso paints(second) > 0, String.Join(",", paints.Values))
        End Using
    End Sub

    ' ── Standard top bar ───────────────────────────────────────────────────────────────────────
    <Fact>
    Public Sub StandardTopBarPaintsTitleAndMenuButtonUntilDetached()
        Using w As New TestWindow()
            ' With no arguments the title is taken from the window, which here reads "Test".
            Dim topBar = w.Window.Shell.AttachStandardTopBar()
            Assert.Same(topBar, w.Window.Shell.TopBar)
            Assert.Equal("Test", topBar.Title)

            ' A 16x8 box covering x 18..33 and y 20..27, centred on the menu button point (26,
            ' 24).
            Dim hamburger As New Rectangle(18, 20, 16, 8)
            Using bmp = w.Capture()
                ' The pixel at (300, 24) lies in the bar between the menu button and the title, so
                ' it shows the bar tint.
                Assert.True(ShellSurface.IsBarTinted(bmp.GetPixel(300, 24)))
                Assert.True(ShellSurface.Ink(bmp, New Rectangle(440, 10, 160, 28)) > 20, "the title is painted")
                Assert.True(ShellSurface.Ink(bmp, hamburger) > 10, "the drawn hamburger is painted")
            End Using

            ' A Lottie menu icon replaces the drawn hamburger (the Skottie stand-in draws nothing).
            topBar.WithMenuLottie(New LottieResourceAssembly(), "menu.json")
            Using bmp = w.Capture()
                Assert.Equal(0, ShellSurface.Ink(bmp, hamburger))
            End Using

            ' Detaching clears TopBar, and the former bar pixel becomes plain white background.
            w.Window.Shell.DetachTopBar()
            Assert.Null(w.Window.Shell.TopBar)
            Using bmp = w.Capture()
                Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(300, 24).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WindowCommandIdsInTheTopBarMenuRunOnTheWindowOnlyWhenStandardCommandsAreOn()
        Using w As New TestWindow()
            Dim commands As New List(Of String)
            Dim windowCommands As New List(Of DRAVOLIOTopBarWindowCommand)
            ' The menu has two rows: "Open" at FirstItemY and "Close window" at SecondItemY. Every
            ' id that is not a window command goes to commandHandler.
            Dim topBar = w.Window.Shell.AttachStandardTopBar(
                title:="Commands",
                configureMenu:=Sub(m) m.AddAction("Open", "app.open").AddAction("Close window", "window.close"),
                commandHandler:=Sub(id) commands.Add(id))
            AddHandler topBar.WindowCommandInvoked, Sub(s, e) windowCommands.Add(e.Command)
            w.Capture()

            ' One click opens the menu at the button; the next click chooses a row.
            ShellSurface.Click(w.Form, MenuButtonX, MenuButtonY)
            ShellSurface.Click(w.Form, 40, FirstItemY)
            Assert.Equal({"app.open"}, commands)

            ' With standard window commands off, "window.close" is an ordinary id. It reaches
            ' commandHandler, raises no WindowCommandInvoked, and leaves the form open.
            topBar.WithoutStandardWindowCommands()
            ShellSurface.Click(w.Form, MenuButtonX, MenuButtonY)
            ShellSurface.Click(w.Form, 40, SecondItemY)
            Assert.Equal({"app.open", "window.close"}, commands)
            Assert.Empty(windowCommands)
            Assert.True(w.Form.Visible)

            ' With them back on, the same row is routed as CloseWindow instead. commandHandler is
            ' not called, so its count stays at 2, and the form closes, which disposes the window.
            topBar.WithStandardWindowCommands()
            ShellSurface.Click(w.Form, MenuButtonX, MenuButtonY)
            ShellSurface.Click(w.Form, 40, SecondItemY)
            Assert.Equal(New DRAVOLIOTopBarWindowCommand() {DRAVOLIOTopBarWindowCommand.CloseWindow}, windowCommands.ToArray())
            Assert.Equal(2, commands.Count)
            Assert.True(w.Window.IsDisposed, "closing the form ends the window")
        End Using
    End Sub

    ' ── Menu button and drop-down menus ────────────────────────────────────────────────────────
    <Fact>
    Public Sub MenuButtonOpensItsMenuAndReportsTheChosenCommand()
        Using w As New TestWindow()
            Dim commands As New List(Of String)
            ' CreateMenuButton hands back a button already bound to this shell, unlike
            ' DRAVOLIOMenuButton.Create in the next fact.
            Dim button = w.Window.Shell.CreateMenuButton("Actions",
                buildMenu:=Sub(m) m.AddAction("One", "cmd.one").AddAction("Two", "cmd.two"),
                commandHandler:=Sub(id) commands.Add(id))
            button.Location = New Point(300, 200)
            w.Form.Controls.Add(button)
            button.BringToFront()
            TestWindow.Pump()

            ' The area starts 2 px right of the button and at y 238, below a button placed at
            ' (300, 200).
            Dim menuArea As New Rectangle(302, 238, 170, 60)
            Using before = w.Capture()
                ' Before the click the area is blank: no pixel differs from white.
                Assert.Equal(0, TestWindow.CountOtherThan(before, Color.White, menuArea))
            End Using
            button.PerformClick()
            Using opened = w.Capture()
                Assert.True(TestWindow.CountOtherThan(opened, Color.White, menuArea) > 1000, "the menu is painted below the button")
            End Using

            ' (340, 280) falls on the second item. Choosing it reports "cmd.two" and closes the
            ' menu, so the area is blank again.
            ShellSurface.Click(w.Form, 340, 280)
            Assert.Equal({"cmd.two"}, commands)
            Using closed = w.Capture()
                Assert.Equal(0, TestWindow.CountOtherThan(closed, Color.White, menuArea))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MenuButtonOpensOnlyOnceBoundAndASecondClickClosesIt()
        Using w As New TestWindow()
            ' Built without any shell, so clicking it shows nothing until it is bound.
            Dim button = DRAVOLIOMenuButton.Create().WithText("Loose").WithMenu(Sub(m) m.AddAction("One", "cmd.one"))
            button.Location = New Point(300, 200)
            w.Form.Controls.Add(button)
            TestWindow.Pump()
            Dim menuArea As New Rectangle(302, 238, 170, 30)

            button.PerformClick()
            Using bmp = w.Capture()
                Assert.Equal(0, TestWindow.CountOtherThan(bmp, Color.White, menuArea))
            End Using

            ' BindMenuButton returns the same button, so it can be chained.
            Assert.Same(button, w.Window.Shell.BindMenuButton(button))
            button.PerformClick()
            Using bmp = w.Capture()
                Assert.True(TestWindow.CountOtherThan(bmp, Color.White, menuArea) > 500)
            End Using
            ' A second click on the bound button closes the open menu.
            button.PerformClick()
            Using bmp = w.Capture()
                Assert.Equal(0, TestWindow.CountOtherThan(bmp, Color.White, menuArea))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DropDownMenuForAControlRunsItemHandlersBeforeTheFallback()
        Using w As New TestWindow()
            Dim calls As New List(Of String)
            Dim anchor = w.Window.Controls.AddButton("Anchor")
            ' The anchor spans x 600..719 and y 300..331, and its menu is drawn below it, from
            ' about y 345.
            w.Window.Controls.Place(anchor, 600, 300, 120, 32)
            Dim menu As Action(Of DRAVOLIODropDownMenuBuilder) =
                Sub(m) m.AddAction("Red", "cmd.red", Sub() calls.Add("red handler")).AddAction("Blue", "cmd.blue")
            w.Capture()

            w.Window.Shell.ShowDropDownMenuForControl(anchor, menu, Sub(id) calls.Add("fallback " & id))
            Using bmp = w.Capture()
                Assert.True(ShellSurface.Ink(bmp, New Rectangle(605, 345, 60, 45)) > 20, "the items are painted below the control")
            End Using
            ' (630, 356) is the first row. Choosing it closes the menu, which is why the menu is
            ' shown again before the second row is clicked.
            ShellSurface.Click(w.Form, 630, 356)
            w.Window.Shell.ShowDropDownMenuForControl(anchor, menu, Sub(id) calls.Add("fallback " & id))
            w.Capture()
            ' 384 is 28 px below 356, the same row pitch as FirstItemY to SecondItemY (66 to 94).
            ShellSurface.Click(w.Form, 630, 384)

            ' The fallback is called only for the item without a handler, and in click order.
            Assert.Equal({"red handler", "fallback cmd.blue"}, calls)
        End Using
    End Sub

    <Fact>
    Public Sub PressBesideASubMenuThatOpenedToTheLeftClosesTheMenu()
        Using w As New TestWindow()
            Dim anchor = w.Window.Controls.AddButton("Anchor")
            ' The anchor sits at x 840, near the right side, so a submenu cannot open to the right
            ' of the menu.
            w.Window.Controls.Place(anchor, 840, 300, 120, 32)
            w.Capture()
            w.Window.Shell.ShowDropDownMenuForControl(anchor,
                Sub(m) m.AddSubMenu("More", Sub(s) s.AddAction("A", "cmd.a").AddAction("B", "cmd.b").AddAction("C", "cmd.c").AddAction("D", "cmd.d")))
            w.Capture()
            ' Clicking "More", the only row, opens its four-item submenu.
            ShellSurface.Click(w.Form, 870, 356)
            Dim subMenuArea As New Rectangle(600, 340, 170, 115)
            Using opened = w.Capture()
                Assert.True(ShellSurface.Ink(opened, subMenuArea) > 20, "the submenu opens left of the menu, which has no room on its right")
            End Using

            ' (870, 430) is below the one-row main menu and right of the submenu, which ends at x
            ' 769, so the press lands beside both.
            ShellSurface.Click(w.Form, 870, 430)
            Using closed = w.Capture()
                ' This area spans both the submenu and the main menu. Zero ink means the whole
                ' menu chain closed.
                Assert.Equal(0, ShellSurface.Ink(closed, New Rectangle(600, 340, 355, 115)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MenuBuilderDerivesMissingIdsAndSharesHandlersWithSubMenus()
        Dim calls As New List(Of String)
        ' An item with no id gets one derived from its label. As asserted below, "Save As..."
        ' becomes "save_as___": lowercase, with the space and each dot turned into an underscore.
        Dim builder = DRAVOLIODropDownMenuBuilder.Create().
            AddAction("Save As...", Nothing).
            AddSubMenu("More", Sub(s) s.AddAction("Export", "File.Export", Sub() calls.Add("export handler")))
        ' The executor looks ids up through submenus as well. An item's own handler wins, and
        ' anything else goes to the fallback.
        Dim execute = builder.CreateCommandExecutor(Sub(id) calls.Add("fallback " & id))

        execute("save_as___")
        ' Surrounding spaces and letter case are ignored, so " file.export " matches "File.Export"
        ' and runs that item's handler.
        execute(" file.export ")
        ' A blank id reaches neither a handler nor the fallback, which is why calls ends with
        ' exactly two entries.
        execute("   ")

        Assert.Equal({"fallback save_as___", "export handler"}, calls)
    End Sub

    ' ── Presentation profiles and remembered bounds ────────────────────────────────────────────
    Private Shared Function PresentationFile(key As String) As String
        ' The resolved folder must lie under the per-user local application data folder. Each key
        ' maps to "<key>.txt" inside it.
        Dim folder = DRAVOLIORuntimeSettingsPathResolver.ResolveApplicationSettingsFolderPath("WindowPresentation")
        Assert.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), folder)
        Return Path.Combine(folder, key & ".txt")
    End Function

    <Fact>
    Public Sub PresentationSavesTheProfileAndBoundsAndRestoresThemInTheNextWindow()
        ' A GUID in "N" format (32 hex digits, no dashes) keeps each run's file separate.
        Dim key = "shelltests-" & Guid.NewGuid().ToString("N")
        Dim file = PresentationFile(key)
        Try
            Using w As New TestWindow()
                ' ApplyAndSave writes the file at once, so it can be read on the next lines.
                w.Window.Presentation.ApplyAndSave(DRAVOLIOWindowPresentationProfileKind.Compact, key)
                Dim b = w.Form.Bounds
                Dim text = IO.File.ReadAllText(file)
                Assert.Contains("ProfileKind=Compact", text)
                ' Bounds are stored as X,Y,Width,Height, for example "Bounds=100,120,700,500".
                Assert.Contains(String.Format("Bounds={0},{1},{2},{3}", b.X, b.Y, b.Width, b.Height), text)

                ' The user moves the window; closing it remembers where it was.
                w.Form.Bounds = New Rectangle(100, 120, 700, 500)
                ' Closing the form saves its current bounds under the same key.
                w.Form.Close()
                Assert.Contains("Bounds=100,120,700,500", IO.File.ReadAllText(file))
            End Using

            Using w As New TestWindow()
                ' Reading the key restores both the saved profile and the saved bounds into a new
                ' window.
                w.Window.Presentation.UseUserPreferences(key)
                Assert.Equal(DRAVOLIOWindowPresentationProfileKind.Compact, w.Window.Presentation.CurrentProfileKind)
                Assert.Equal(New Rectangle(100, 120, 700, 500), w.Form.Bounds)
            End Using
        Finally
            ' File.Delete does nothing when the file is absent, so cleanup also passes when no
            ' file was written.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub SavedBoundsOffEveryScreenAreNotRestoredButTheProfileIs()
        Dim id = Guid.NewGuid().ToString("N")
        Dim file = PresentationFile("shelltests_" & id)
        Try
            ' The file is written before any save has run, so its folder may not exist yet.
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            ' One key=value pair per line, with LF endings. A position of (5000, 5000) places the
            ' saved bounds off every screen in this check.
            IO.File.WriteAllText(file, "Version=1" & vbLf & "ProfileKind=Spacious" & vbLf & "WindowState=Normal" & vbLf & "Bounds=5000,5000,800,600" & vbLf)
            Using w As New TestWindow()
                ' A path separator in the key is folded into the file name.
                w.Window.Presentation.UseUserPreferences("shelltests/" & id)
                Assert.Equal(DRAVOLIOWindowPresentationProfileKind.Spacious, w.Window.Presentation.CurrentProfileKind)
                Dim planned = w.Form.Bounds
                ' The saved 800x600 size is not taken, because the bounds are off screen.
                Assert.NotEqual(New Size(800, 600), planned.Size)
                ' The window got the Spacious default placement instead.
                w.Window.Presentation.Apply(DRAVOLIOWindowPresentationProfileKind.Spacious)
                ' Applying Spacious again gives the same bounds, which shows the window received
                ' that profile's default placement.
                Assert.Equal(w.Form.Bounds, planned)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub OneShotPresentationStopsSavingUnderTheEarlierKey()
        Dim key = "shelltests-" & Guid.NewGuid().ToString("N")
        Dim file = PresentationFile(key)
        Try
            Using w As New TestWindow()
                w.Window.Presentation.UseUserPreferences(key)
                ' Apply, unlike ApplyAndSave, does not keep the earlier key. SaveCurrent then
                ' returns False and closing writes nothing, so the file never appears.
                w.Window.Presentation.Apply(DRAVOLIOWindowPresentationProfileKind.Standard)
                Assert.False(w.Window.Presentation.SaveCurrent())
                w.Form.Close()
            End Using
            Assert.False(IO.File.Exists(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ' ── Soft shadow and borderless resize ──────────────────────────────────────────────────────
    <Fact>
    Public Sub SoftShadowStateFollowsUseClearAndCloseWhileTheNativeCallsFail()
        Using w As New TestWindow()
            Dim chrome = w.Window.Chrome
            Assert.False(chrome.HasShadow)

            ' dwmapi/user32 are missing here: the calls fail inside and the shadow stays attached.
            Assert.Same(chrome, chrome.UseSoftShadow(DRAVOLIOWindowShadowMode.SystemDwm))
            Assert.True(chrome.HasShadow)
            chrome.Apply()
            Assert.True(chrome.HasShadow)

            ' Clear drops the shadow. A call with no arguments turns it back on.
            chrome.Clear()
            Assert.False(chrome.HasShadow)
            chrome.UseSoftShadow()
            Assert.True(chrome.HasShadow)

            ' Closing the form both clears the shadow and disposes the chrome, so any later
            ' request throws.
            w.Form.Close()
            Assert.False(chrome.HasShadow)
            Assert.True(chrome.IsDisposed)
            Assert.Throws(Of ObjectDisposedException)(Function() chrome.UseSoftShadow())
        End Using
    End Sub

    ' ── Size profiles ──────────────────────────────────────────────────────────────────────────
    Private Shared Function BarRows(bmp As Bitmap) As Integer
        ' Counts tinted pixels in column x=300 over rows 0..99, so a taller bar gives a larger
        ' count.
        Return Enumerable.Range(0, 100).Count(Function(y) ShellSurface.IsBarTinted(bmp.GetPixel(300, y)))
    End Function

    <Fact>
    Public Sub SizeProfileApplyAndSaveResizesTheTopBarAndIsRemembered()
        ' The size profile file is shared beyond this fact. Its prior content is kept so that
        ' Finally can restore it, and Nothing means the file did not exist.
        Dim file = DRAVOLIOSizeProfilePersistenceStore.ResolveSettingsFilePath()
        Dim earlier As String = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Dim changes As New List(Of String)
        Dim onChanged As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs) = Sub(s, e) changes.Add(e.OldKind.ToString() & ">" & e.NewKind.ToString())
        Try
            Using w As New TestWindow()
                ' Resetting first makes the starting kind Default, so the first recorded change
                ' reads "Default>Large".
                w.Window.Sizing.Reset()
                w.Window.Shell.AttachStandardTopBar()
                Dim defaultRows = BarRows(w.Capture())
                ' The handler is attached after the reset and after the bar is attached, so only
                ' the changes below are recorded.
                AddHandler w.Window.Sizing.CurrentChanged, onChanged

                w.Window.Sizing.ApplyAndSave(DRAVOLIOSizeProfileKind.Large)
                Assert.Equal({"Default>Large"}, changes)
                Assert.Equal(DRAVOLIOSizeProfileKind.Large, w.App.Sizing.CurrentKind)
                ' The file stores just the kind name; Trim drops surrounding whitespace.
                Assert.Equal("Large", IO.File.ReadAllText(file).Trim())
                Assert.True(BarRows(w.Capture()) > defaultRows, "the bar grows with the profile")

                ' Reset returns to Default and raises the event but does not rewrite the file,
                ' which still reads "Large".
                w.Window.Sizing.Reset()
                Assert.Equal({"Default>Large", "Large>Default"}, changes)
                Assert.Equal("Large", IO.File.ReadAllText(file).Trim())
                Assert.Equal(defaultRows, BarRows(w.Capture()))

                ' Per-control size intents follow the same scale.
                Assert.True(w.Window.Shell.CreateMenuButton().WithSize(DRAVOLIOSize.Large).Height >
                            w.Window.Shell.CreateMenuButton().WithSize(DRAVOLIOSize.Compact).Height)
            End Using
        Finally
            ' Detaches the handler and resets the shared service, so later facts start at Default
            ' without this handler.
            RemoveHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, onChanged
            DRAVOLIORuntimeSizeProfileService.Reset()
            ' Puts back the prior content, or deletes the file if there was none.
            If earlier Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, earlier)
        End Try
    End Sub

    <Fact>
    Public Sub SizeProfilesCompareByKindAndTheStoredKindIsReadLeniently()
        Dim file = DRAVOLIOSizeProfilePersistenceStore.ResolveSettingsFilePath()
        Dim earlier As String = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Dim changes As Integer = 0
        Dim onChanged As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs) = Sub(s, e) changes += 1
        Try
            Using w As New TestWindow()
                w.Window.Sizing.Reset()
                AddHandler w.App.Sizing.CurrentChanged, onChanged
                ' Requesting the kind already in use returns False and raises no event. A Default
                ' profile object counts as the same kind, so it also returns False.
                Assert.False(w.App.Sizing.TryUse(DRAVOLIOSizeProfileKind.Default))
                Assert.False(w.App.Sizing.TryApplyAndSave(DRAVOLIOSizeProfile.Default))
                Assert.Equal(0, changes)
                Assert.Equal("Default", IO.File.ReadAllText(file).Trim())
            End Using

            ' Stored text is read leniently: surrounding spaces and letter case are ignored, so "
            ' large " loads as Large.
            IO.File.WriteAllText(file, "  large " & vbLf)
            Assert.Equal(DRAVOLIOSizeProfileKind.Large, DRAVOLIOSizeProfilePersistenceStore.LoadOrDefault().Kind)
            ' An unknown name such as "Huge" falls back to Default rather than failing.
            IO.File.WriteAllText(file, "Huge")
            Assert.Equal(DRAVOLIOSizeProfileKind.Default, DRAVOLIOSizeProfilePersistenceStore.LoadOrDefault().Kind)
        Finally
            RemoveHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, onChanged
            If earlier Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, earlier)
        End Try
    End Sub

    ' ── Surface material ───────────────────────────────────────────────────────────────────────
    <Fact>
    Public Sub WindowSurfaceMaterialRepaintsTheMenuSurface()
        Using w As New TestWindow()
            Dim anchor = w.Window.Controls.AddButton("Anchor")
            w.Window.Controls.Place(anchor, 600, 300, 120, 32)
            w.Window.Shell.ShowDropDownMenuForControl(anchor, Sub(m) m.AddAction("Red", "cmd.red"))
            Assert.Equal("auto", w.Window.SurfaceMaterial)
            Dim light As Color
            Using bmp = w.Capture()
                ' (700, 345) lies inside the open menu, just below the anchor, so it samples the
                ' menu surface.
                light = bmp.GetPixel(700, 345)
            End Using

            ' WithSurfaceMaterial returns the window for chaining. "Graphite Metal" is normalized
            ' to "surface.material.graphite-metal".
            Assert.Same(w.Window, w.Window.WithSurfaceMaterial("Graphite Metal"))
            Assert.Equal("surface.material.graphite-metal", w.Window.SurfaceMaterial)
            Using bmp = w.Capture()
                ' Brightness runs from 0 to 1, so the menu pixel must darken by more than 0.3.
                Assert.True(bmp.GetPixel(700, 345).GetBrightness() < light.GetBrightness() - 0.3F, "the menu takes the dark graphite surface")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MaterialScopeAppliesOneNormalizedKeyEverywhereAndTheGatewayListsAutoFirst()
        Dim options = DRAVOLIOApplicationSurfaceMaterialGateway.GetSelectableMaterials()
        ' "auto" is listed first, and "surface.material.platform-default" is not offered at all.
        Assert.Equal("auto", options(0).Key)
        Assert.DoesNotContain(options, Function(o) o.Key = "surface.material.platform-default")
        Assert.Contains(options, Function(o) o.Key = "surface.material.warm-paper")
        Assert.True(DRAVOLIOApplicationSurfaceMaterialGateway.IsAutoMaterialKey("auto"))
        Assert.False(DRAVOLIOApplicationSurfaceMaterialGateway.IsAutoMaterialKey("surface.material.warm-paper"))

        Using w As New TestWindow()
            Dim topBar = w.Window.Shell.AttachStandardTopBar()
            ' Registering the same top bar twice is accepted, and each call returns the scope.
            Dim scope = DRAVOLIOApplicationSurfaceMaterialGateway.CreateScope(w.Window).RegisterTopBar(topBar).RegisterTopBar(topBar)
            ' The top bar takes the material from the scope and from the window; back on auto it looks as before.
            Dim bar As New Rectangle(0, 0, 1000, 46)
            Dim plain = w.Capture()

            ' " warm_paper " is trimmed, its underscore becomes a hyphen, and the key prefix is
            ' added. The same key then reaches the window, the top bar, tooltips and toast
            ' options.
            scope.Apply(" warm_paper ")
            Assert.Equal("surface.material.warm-paper", scope.CurrentMaterialKey)
            Assert.Equal("surface.material.warm-paper", w.Window.SurfaceMaterial)
            Assert.Equal("surface.material.warm-paper", topBar.SurfaceMaterial)
            Assert.Equal("surface.material.warm-paper", w.Window.Services.Tooltips.SurfaceMaterial)
            Assert.Equal("surface.material.warm-paper", scope.CreateToastOptions("Saved").SurfaceMaterial)
            Using paper = w.Capture()
                ' Compares the two captures inside the 1000x46 bar rectangle; more than 5000
                ' changed pixels means the bar was redrawn.
                Assert.True(OverlayTests.Changed(plain, paper, bar) > 5000, "the top bar is drawn with warm paper")
            End Using

            ' A blank key goes back to "auto", and the bar must then match the first capture pixel
            ' for pixel.
            scope.Apply("   ")
            Assert.Equal("auto", w.Window.SurfaceMaterial)
            Assert.Equal("auto", topBar.SurfaceMaterial)
            Using again = w.Capture()
                Assert.Equal(0, OverlayTests.Changed(plain, again, bar))
            End Using
            ' A material set on the window alone, without the scope, also reaches the registered
            ' top bar.
            w.Window.WithSurfaceMaterial("Graphite Metal")
            Using graphite = w.Capture()
                Assert.True(OverlayTests.Changed(plain, graphite, bar) > 5000, "the top bar is drawn with graphite metal")
            End Using
            ' The first capture is kept until here because every comparison above uses it.
            plain.Dispose()
        End Using
    End Sub
End Class
