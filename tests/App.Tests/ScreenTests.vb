Imports System.IO
Imports ZenleNor.Application
Imports ZenleNor.Certification
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.DiagnosticsDashboard
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Output
Imports ZenleNor.Verification

''' <summary>The screens the SDK attaches to a window, application output, and the settings window.</summary>
Public Class ScreenTests

    ' The localization page lists the cultures; picking Arabic in the opened picker previews right-to-left,
    ' mirrored text, and Refresh goes back to the first culture.
    <Fact>
    Public Sub LocalizationPageShowsCultureFactsAndPreviewsTheChosenCulture()
        Using w = ProgramWindow()
            Using DRAVOLIOLocalizationRtl.AttachPage(w.Window)
                ' The status label must read exactly this text, not merely start with the prefix.
                Assert.Equal("Localization / RTL status: product-layer ready", LabelStartingWith(w, "Localization / RTL status:").Text)
                Assert.Contains("RTL: Yes", LabelStartingWith(w, "Cultures: 3").Text)
                Dim picker = Controls(Of DRAVOLIOComboBox)(w).Single()
                Assert.Equal(3, picker.Items.Count)

                ' End moves the selection only while the drop-down is open.
                ScrollToAndClick(w, picker)
                Nav.Key(w, Keys.End)
                Nav.Key(w, Keys.Enter)
                Assert.Equal(2, picker.SelectedIndex)
                ' The preview label is kept, so the Refresh check below sees the same label
                ' rewritten rather than a new one.
                Dim preview = LabelStartingWith(w, "ar-SY preview")
                Assert.StartsWith("ar-SY preview — Right-to-left, Mirrored", preview.Text)
                ' After the pick, four list views hold rows.
                Assert.Equal(4, Controls(Of DRAVOLIOListView)(w).Where(Function(list) list.Items.Count > 0).Count())

                ScrollToAndClick(w, Controls(Of DRAVOLIOButton)(w).Single(Function(b) b.Text = "Refresh localization facts"))
                ' Refresh puts the picker back on the first culture and rewrites the same preview
                ' label.
                Assert.Equal(0, picker.SelectedIndex)
                Assert.StartsWith("en-US preview", preview.Text)
            End Using
        End Using
    End Sub

    ' The dashboard lists the components, steps to the next one and starts a capture; a snapshot writes
    ' baseline images, a second one compares against them and reports a changed baseline as failed.
    <Fact>
    Public Sub RenderVerificationDashboardAndSnapshotWriteAndCompareImages()
        ' A fresh folder for baselines, removed in Finally whether the test passes or not.
        Dim dir = NewTempDir()
        Try
            Using w = ProgramWindow()
                Using DRAVOLIORenderVerification.AttachDashboard(w.Window, dir)
                    Dim status = LabelStartingWith(w, "PNG capture: not started |")
                    ' The count after the bar must be a number with no leading zero, so at least
                    ' one component is listed.
                    Assert.Matches("\| [1-9][0-9]* components listed", status.Text)
                    Assert.Contains(Controls(Of DRAVOLIOListView)(w), Function(list) list.Items.Count > 0)

                    ' The label object is kept so its text can be checked again after stepping.
                    Dim selected = LabelStartingWith(w, "Selected component 1 of ")
                    ScrollToAndClick(w, Controls(Of DRAVOLIOButton)(w).Single(Function(b) b.Text = "Next component"))
                    Assert.StartsWith("Selected component 2 of ", selected.Text)
                    ScrollToAndClick(w, Controls(Of DRAVOLIOButton)(w).Single(Function(b) b.Text = "Start PNG capture"))
                    ' Starting capture rewrites the same status label to its visual-proof text.
                    Assert.StartsWith("Visual proof: ", status.Text)
                End Using
            End Using

            ' Called after the dashboard is detached; the first run finds no baselines and writes
            ' them, at least one PNG per entry.
            Dim first = DRAVOLIORenderVerification.CreateSnapshot(dir)
            Assert.True(first.EntryCount > 0)
            Assert.Equal(0, first.InvalidCount)
            Assert.True(Directory.GetFiles(first.BaselineDirectory, "*.png", SearchOption.AllDirectories).Length >= first.EntryCount)
            Using bmp = first.Entries(0).CreateCurrentBitmap()
                Assert.True(bmp.Width > 0 AndAlso bmp.Height > 0)
            End Using

            ' The second run compares against the baselines: the unchanged ones pass, a changed one is reported as failed.
            Dim baseline = first.Entries(0).BaselineImagePath
            ' The bytes go through a MemoryStream so the Bitmap does not hold the file open while
            ' it is saved back over the same path.
            Using image As New Bitmap(New MemoryStream(File.ReadAllBytes(baseline))), g = Graphics.FromImage(image)
                ' Paints the top-left quarter magenta, so that entry's baseline no longer matches
                ' what is drawn now.
                g.FillRectangle(Brushes.Magenta, 0, 0, image.Width \ 2, image.Height \ 2)
                image.Save(baseline, Imaging.ImageFormat.Png)
            End Using
            Dim second = DRAVOLIORenderVerification.CreateSnapshot(dir)
            Assert.Equal(DRAVOLIORenderVerificationOutcome.Failed, second.Entries.Single(Function(e) e.BaselineImagePath = baseline).Outcome)
            ' All entries but the altered one pass, and one failure makes the whole snapshot fail.
            Assert.Equal(second.EntryCount - 1, second.PassedCount)
            Assert.False(second.Passed)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' The diagnostics dashboard fills its metric rows and describes the selected one.
    <Fact>
    Public Sub DiagnosticsDashboardListsMetricsAndDescribesTheSelectedOne()
        Using w As New TestWindow()
            Using DRAVOLIODiagnosticsDashboard.AttachDashboard(w.Window)
                Dim status = LabelStartingWith(w, "Diagnostics status:")
                Assert.DoesNotContain("unavailable", status.Text)
                Assert.DoesNotContain("loading", status.Text)
                Dim metrics = Controls(Of DRAVOLIOListView)(w).Single()
                Assert.True(metrics.Items.Count > 1)
                ' The rows label must start with the list's actual item count.
                Assert.StartsWith("Rows: " & metrics.Items.Count & " |", LabelStartingWith(w, "Rows: ").Text)

                metrics.SelectedIndex = 1
                ' Selecting row 1 must produce a label that starts with that row's text and a
                ' dash.
                Assert.NotNull(LabelStartingWith(w, metrics.Items(1).Text & " — "))
            End Using
        End Using
    End Sub

    ' The certification centre states the readiness that its areas' audits compute, lists the areas, describes
    ' the selected one, and Refresh lists them anew.
    <Fact>
    Public Sub CertificationCenterStatesReadinessAndDescribesTheSelectedArea()
        Using w = ProgramWindow()
            Using ZenleNorCertification.AttachCenter(w.Window)
                Dim areas = Controls(Of DRAVOLIOListView)(w).Single()
                Assert.True(areas.Items.Count > 1)
                ' The first sub-item of each area holds its status; statuses starting with "Ready"
                ' count as certified.
                Dim statuses = areas.Items.Select(Function(area) area.SubItems(0)).ToList()
                Dim certified = statuses.Where(Function(status) status.StartsWith("Ready")).Count()
                ' Expected readiness is derived from the listed statuses: for Ready, Ready and
                ' Incomplete it is "Blocked", and the line below expects "2 of 3".
                Assert.Equal("Commercial readiness: " & If(statuses.Contains("Blocked") OrElse statuses.Contains("Incomplete"), "Blocked",
                                                          If(statuses.All(Function(status) status = "Ready"), "Certified — ready to show", "Pass with warnings")),
                             LabelStartingWith(w, "Commercial readiness: ").Text)
                Assert.Contains(certified & " of " & areas.Items.Count & " certification areas are gate-certified", LabelStartingWith(w, "ZenleNor ").Text)

                areas.SelectedIndex = 1
                Assert.Contains("ZenleNor owner: ", LabelStartingWith(w, areas.Items(1).Text & ": ").Text)
                Dim listed = areas.Items(0)
                ScrollToAndClick(w, Controls(Of DRAVOLIOButton)(w).Single(Function(b) b.Text = "Refresh status"))
                ' Refresh builds new item objects, yet lists the same number of areas.
                Assert.NotSame(listed, areas.Items(0))
                Assert.Equal(statuses.Count, areas.Items.Count)
            End Using
        End Using
    End Sub

    ' Every runtime surface-material consumer and gateway member has its proof, so the centre lists the surface
    ' material lab as ready, not blocked.
    <Fact>
    Public Sub CertificationCenterListsTheProofedSurfaceMaterialLabAsReady()
        Using w As New TestWindow()
            Using ZenleNorCertification.AttachCenter(w.Window)
                ' Single fails unless exactly one area has this name.
                Dim lab = Controls(Of DRAVOLIOListView)(w).Single().Items.Single(Function(area) area.Text = "Surface Material Live Lab")
                Assert.Equal("Ready", lab.SubItems(0))
            End Using
        End Using
    End Sub

    ' Manifests and a visual-capture PNG are exported to files; PDF and printer are reported as not available.
    <Fact>
    Public Sub OutputExportsManifestsAndVisualCaptureAndRefusesPdfAndPrinter()
        Dim dir = NewTempDir()
        Try
            ' Output is taken from a freshly created application, not from a window.
            Dim output = DRAVOLIOApplication.Create().Output
            Dim readiness = output.ExportReadinessManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.File(Path.Combine(dir, "readiness.json")))
            Assert.True(readiness.Succeeded, readiness.Summary)
            Assert.Contains("notAvailableCapabilityCount", File.ReadAllText(readiness.ArtifactPath))
            Dim catalog = output.ExportCapabilityCatalogManifest(DRAVOLIOOutputFormat.PlainText)
            Assert.True(catalog.Succeeded AndAlso catalog.Content.Length > 0)

            Dim png = output.ExportVisualCapturePng(DRAVOLIOOutputTarget.Directory(dir))
            Assert.True(png.Succeeded, png.Summary & " " & String.Join(" ", png.Details))
            Dim bytes = File.ReadAllBytes(png.ArtifactPath)
            ' The file must start with the four PNG signature bytes and then decode with SkiaSharp
            ' to a non-empty image.
            Assert.Equal({&H89, &H50, &H4E, &H47}, bytes.Take(4).Select(Function(b) CInt(b)).ToArray())
            Using decoded = SKBitmap.Decode(bytes)
                Assert.True(decoded.Width > 0 AndAlso decoded.Height > 0)
            End Using

            ' A PDF document and a print job, each asked for in a format it cannot be exported in
            ' here.
            For Each request In {New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.PdfDocument, DRAVOLIOOutputFormat.Pdf, DRAVOLIOOutputTarget.Directory(dir)),
                                 New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.PrintJob, DRAVOLIOOutputFormat.Printer, DRAVOLIOOutputTarget.Memory())}
                Dim result = output.Export(request)
                Assert.Equal(DRAVOLIOOutputOperationStatus.Unsupported, result.Status)
                Assert.Equal(DRAVOLIOOutputFailureReason.UnsupportedArtifact, result.FailureReason)
                Assert.False(output.CanExport(request.ArtifactKind, request.Format))
                ' The refusal also shows up in CanExport and in the capability catalog's entry for
                ' that kind and format.
                Assert.Equal(DRAVOLIOOutputCapabilityStatus.NotAvailable, output.GetCapabilityCatalog().FindCapability(request.ArtifactKind, request.Format).Status)
            Next
            ' Only the two successful exports wrote files; the visual capture took its name from
            ' the folder target.
            Assert.Equal({"readiness.json", "dravolio-visual-capture.png"}.OrderBy(Function(n) n), Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub OutputReportsBadTargetsUnknownScenariosWrongFormatsAndKeptFiles()
        Dim dir = NewTempDir()
        Try
            Dim output = DRAVOLIOApplication.Create().Output
            ' A file target whose path is only spaces counts as missing.
            Assert.Equal(DRAVOLIOOutputFailureReason.MissingTarget, output.ExportChartFoundationManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.File("  ")).FailureReason)
            Assert.Equal(DRAVOLIOOutputFailureReason.InvalidRequest, output.Export(Nothing).FailureReason)
            ' A visual capture asked for as JSON is refused on format before its null target
            ' matters.
            Assert.Equal(DRAVOLIOOutputFailureReason.UnsupportedFormat, output.Export(New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.VisualCapture, DRAVOLIOOutputFormat.Json, Nothing)).FailureReason)
            Assert.Equal(DRAVOLIOOutputFailureReason.ScenarioNotFound, output.ExportVisualCapturePng(Nothing, DRAVOLIOOutputOptions.ForVisualCapture("no-such-scenario")).FailureReason)

            Dim target = DRAVOLIOOutputTarget.File(Path.Combine(dir, "report.txt"))
            File.WriteAllText(target.FilePath, "kept")
            ' With overwriting turned off an existing file is a write failure and its contents
            ' stay "kept".
            Dim refused = output.ExportReportPreviewManifest(DRAVOLIOOutputFormat.PlainText, target, New DRAVOLIOOutputOptions(overwriteExisting:=False))
            Assert.Equal(DRAVOLIOOutputFailureReason.DestinationWriteFailed, refused.FailureReason)
            Assert.Equal("kept", File.ReadAllText(target.FilePath))
            ' The default options replace the existing file.
            Assert.True(output.ExportReportPreviewManifest(DRAVOLIOOutputFormat.PlainText, target).Succeeded)
            Assert.NotEqual("kept", File.ReadAllText(target.FilePath))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' The bundle manifest alone, asked for into a folder, writes that one file and lists no supporting artifacts.
    <Fact>
    Public Sub OutputExportsTheBundleManifestAloneIntoAFolder()
        Dim dir = NewTempDir()
        Try
            Dim result = DRAVOLIOApplication.Create().Output.ExportProductEvidenceBundleManifest(DRAVOLIOOutputTarget.Directory(dir))
            Assert.True(result.Succeeded, result.Summary)
            ' The JSON text must carry this key with the value 0, quotes included.
            Assert.Contains("""supportingArtifactCount"": 0,", File.ReadAllText(result.ArtifactPath))
            ' The folder holds this one file and nothing else.
            Assert.Equal({"dravolio-output-product-bundle.json"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' The settings window's size-profile section applies the chosen profile, saves it and closes.
    <Fact>
    Public Sub SettingsWindowAppliesAndSavesTheChosenSizeProfile()
        ' Uses the real settings file, so its contents and whether its folder existed are saved
        ' first and restored in Finally.
        Dim file = DRAVOLIOSizeProfilePersistenceStore.ResolveSettingsFilePath()
        Dim savedBefore As String = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Dim folderBefore = Directory.Exists(Path.GetDirectoryName(file))
        Using w As New TestWindow()
            Dim kindBefore = w.Window.Sizing.CurrentKind
            Try
                w.Window.Sizing.Use(DRAVOLIOSizeProfileKind.Default)
                Dim session = w.Window.Settings.ShowApplicationSettingsWindow()
                Dim settingsForm = session.Window.OwnerForm
                Assert.True(settingsForm.Visible)
                TestWindow.Pump()
                Dim sw = session.Window
                Dim picker = sw.Controls.GetSnapshot().OfType(Of DRAVOLIOSegmentedControl)().Single()
                ' Segment 2 of 5 is Comfortable; picking it only stages the choice, so the current
                ' profile stays Default.
                Nav.ClickAt(settingsForm, SegmentCenter(sw, picker, 2, 5))
                Assert.Equal("Selected: Comfortable. Press Apply to save. Current: Default.",
                             sw.Controls.GetSnapshot().OfType(Of DRAVOLIOLabel)().Single(Function(l) l.Text.StartsWith("Selected:")).Text)
                Assert.Equal(DRAVOLIOSizeProfileKind.Default, w.Window.Sizing.CurrentKind)

                Dim apply = sw.Controls.GetSnapshot().OfType(Of DRAVOLIOButton)().Single(Function(b) b.Text = "Apply")
                Dim r = sw.Geometry.ControlHitBoundsPx(apply)
                ' Clicks the centre of Apply's hit bounds on the settings form itself.
                Nav.ClickAt(settingsForm, New Point(CInt(r.MidX), CInt(r.MidY)))

                Assert.Equal(DRAVOLIOSizeProfileKind.Comfortable, w.Window.Sizing.CurrentKind)
                ' Apply changes the profile, writes its name to the settings file, and closes and
                ' disposes the settings window.
                Assert.Equal("Comfortable", IO.File.ReadAllText(file).Trim())
                Assert.Equal(DRAVOLIOApplicationSettingsCloseReason.Applied, session.CloseReason)
                Assert.True(session.IsDisposed)
                Assert.True(settingsForm.IsDisposed)
            Finally
                w.Window.Sizing.Use(kindBefore)
                ' If no file existed before, the one Apply wrote is deleted, and its folder too if
                ' the folder was created by the test.
                If savedBefore Is Nothing Then
                    IO.File.Delete(file)
                    If Not folderBefore Then Directory.Delete(Path.GetDirectoryName(file))
                Else
                    IO.File.WriteAllText(file, savedBefore)
                End If
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SettingsPageKeepsAPendingChoiceUntilApplyAndCancelDropsIt()
        Using w As New TestWindow()
            Dim kindBefore = w.Window.Sizing.CurrentKind
            Try
                w.Window.Sizing.Use(DRAVOLIOSizeProfileKind.Default)
                Dim options As New DRAVOLIOApplicationSettingsPageOptions() With {.IncludePreviewControls = False}
                Dim shown = w.Window.Settings.ShowApplicationSettingsPage(options)
                Assert.True(shown.Succeeded)
                Dim picker = shown.Controls.OfType(Of DRAVOLIOSegmentedControl)().Single()
                Dim status = shown.Controls.OfType(Of DRAVOLIOLabel)().Single(Function(l) l.Text.StartsWith("Current size profile"))
                Dim cancel = shown.Controls.OfType(Of DRAVOLIOButton)().Single(Function(b) b.Text = "Cancel")
                ' The page shows the current profile and no pending change before anything is
                ' picked.
                Assert.Equal("Current size profile: Default. No pending changes.", status.Text)

                ' A profile switched elsewhere is followed while nothing is pending.
                w.Window.Sizing.Use(DRAVOLIOSizeProfileKind.Large)
                Assert.Equal("Current size profile: Large. No pending changes.", status.Text)

                ' A capture pumps and paints the page before the picker's geometry is read for the
                ' click.
                w.Capture().Dispose()
                Nav.ClickAt(w, SegmentCenter(w.Window, picker, 2, 5))
                Assert.Equal("Selected: Comfortable. Press Apply to save. Current: Large.", status.Text)
                ' Cancel drops the staged Comfortable, so Large stays current and the status line
                ' returns to no pending changes.
                Nav.Click(w, cancel)
                Assert.Equal(DRAVOLIOSizeProfileKind.Large, w.Window.Sizing.CurrentKind)
                Assert.Equal("Current size profile: Large. No pending changes.", status.Text)

                Dim empty = w.Window.Settings.ShowApplicationSettingsPage(New DRAVOLIOApplicationSettingsPageOptions() With {.Title = "", .Subtitle = "", .IncludeSizingSection = False})
                Assert.Equal(DRAVOLIOApplicationSettingsPageResultStatus.NoSections, empty.Status)
            Finally
                w.Window.Sizing.Use(kindBefore)
            End Try
        End Using
    End Sub

    ' The window as the program joins it: 1100x720 under the standard top bar.
    Private Shared Function ProgramWindow() As TestWindow
        Dim w As New TestWindow(1100, 720)
        w.Window.Shell.AttachStandardTopBar()
        Return w
    End Function

    ' Rolls the wheel over the page until the control lies below the top bar and inside the window, checks that it has
    ' usable bounds there, and clicks its centre.
    Private Shared Sub ScrollToAndClick(w As TestWindow, control As DRAVOLIOControlBase)
        ' The viewport in pixels starts below the standard top bar's content offset.
        Dim view = w.Window.Geometry.SurfaceViewportPx(w.Window.Shell.StandardContentTopLogical)
        Dim r = w.Window.Geometry.ControlHitBoundsPx(control)
        ' At most 60 wheel steps; 120 scrolls up when the control is above the viewport, and -120
        ' scrolls down when it is below.
        For i = 1 To 60
            If r.Top >= view.Top AndAlso r.Bottom <= view.Bottom Then Exit For
            Nav.Raise(w.Form, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, CInt(view.MidX), CInt(view.MidY), If(r.Top < view.Top, 120, -120)))
            TestWindow.Pump()
            r = w.Window.Geometry.ControlHitBoundsPx(control)
        Next
        ' After scrolling the control must be at least 24 × 24 pixels and wholly inside the
        ' viewport, or the test fails showing its bounds.
        Assert.True(r.Width >= 24 AndAlso r.Height >= 24 AndAlso r.Top >= view.Top AndAlso r.Bottom <= view.Bottom, r.ToString())
        Nav.ClickAt(w, New Point(CInt(r.MidX), CInt(r.MidY)))
    End Sub

    Private Shared Function Controls(Of T As DRAVOLIOControlBase)(w As TestWindow) As List(Of T)
        Return w.Window.Controls.GetSnapshot().OfType(Of T)().ToList()
    End Function

    Private Shared Function LabelStartingWith(w As TestWindow, prefix As String) As DRAVOLIOLabel
        ' Ordinal StartsWith, and Single fails unless exactly one label matches, so each prefix
        ' must pick out one label.
        Return Controls(Of DRAVOLIOLabel)(w).Single(Function(l) l.Text.StartsWith(prefix, StringComparison.Ordinal))
    End Function

    ' The size-profile picker's segments share its width equally.
    Private Shared Function SegmentCenter(window As DRAVOLIOApplicationWindow, picker As DRAVOLIOSegmentedControl, index As Integer, count As Integer) As Point
        Dim r = window.Geometry.ControlContentBoundsPx(picker)
        ' Left edge plus (index + 0.5) segment widths: left 100, width 500, index 2 of 5 gives x
        ' 100 + 500 × 2.5 / 5 = 350.
        Return New Point(CInt(r.Left + r.Width * (index + 0.5F) / count), CInt(r.MidY))
    End Function

    Private Shared Function NewTempDir() As String
        ' A new GUID in "N" form, 32 hex digits, makes a separate folder for each test that calls
        ' this.
        Dim dir = Path.Combine(Path.GetTempPath(), "navtests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Class
