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

''' <summary>Jobs 59-64: the screens the SDK attaches to a window, application output, and the settings window.</summary>
Public Class ScreenTests

    ' Job 59: the localization page lists the cultures; picking Arabic previews right-to-left, mirrored text.
    <Fact>
    Public Sub LocalizationPageShowsCultureFactsAndPreviewsTheChosenCulture()
        Using w As New TestWindow()
            Using DRAVOLIOLocalizationRtl.AttachPage(w.Window)
                Assert.Equal("Localization / RTL status: product-layer ready", LabelStartingWith(w, "Localization / RTL status:").Text)
                Assert.Contains("RTL: Yes", LabelStartingWith(w, "Cultures: 3").Text)
                Dim picker = Controls(Of DRAVOLIOComboBox)(w).Single()
                Assert.Equal(3, picker.Items.Count)

                picker.SelectedIndex = 2
                Dim preview = LabelStartingWith(w, "ar-SY preview")
                Assert.StartsWith("ar-SY preview — Right-to-left, Mirrored", preview.Text)
                Assert.Equal(4, Controls(Of DRAVOLIOListView)(w).Where(Function(list) list.Items.Count > 0).Count())
            End Using
        End Using
    End Sub

    ' Job 60: the dashboard lists the components; a snapshot writes baseline images, and a second one compares against them.
    <Fact>
    Public Sub RenderVerificationDashboardAndSnapshotWriteAndCompareImages()
        Dim dir = NewTempDir()
        Try
            Using w As New TestWindow()
                Using DRAVOLIORenderVerification.AttachDashboard(w.Window, dir)
                    Dim status = LabelStartingWith(w, "PNG capture: not started |")
                    Assert.Matches("\| [1-9][0-9]* components listed", status.Text)
                    Assert.Contains(Controls(Of DRAVOLIOListView)(w), Function(list) list.Items.Count > 0)
                End Using
            End Using

            Dim first = DRAVOLIORenderVerification.CreateSnapshot(dir)
            Assert.True(first.EntryCount > 0)
            Assert.Equal(0, first.InvalidCount)
            Assert.True(Directory.GetFiles(first.BaselineDirectory, "*.png", SearchOption.AllDirectories).Length >= first.EntryCount)
            Using bmp = first.Entries(0).CreateCurrentBitmap()
                Assert.True(bmp.Width > 0 AndAlso bmp.Height > 0)
            End Using

            Dim second = DRAVOLIORenderVerification.CreateSnapshot(dir)
            Assert.Equal(second.EntryCount, second.PassedCount)
            Assert.True(second.Passed)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' Job 61: the diagnostics dashboard fills its metric rows and describes the selected one.
    <Fact>
    Public Sub DiagnosticsDashboardListsMetricsAndDescribesTheSelectedOne()
        Using w As New TestWindow()
            Using DRAVOLIODiagnosticsDashboard.AttachDashboard(w.Window)
                Dim status = LabelStartingWith(w, "Diagnostics status:")
                Assert.DoesNotContain("unavailable", status.Text)
                Assert.DoesNotContain("loading", status.Text)
                Dim metrics = Controls(Of DRAVOLIOListView)(w).Single()
                Assert.True(metrics.Items.Count > 1)
                Assert.StartsWith("Rows: " & metrics.Items.Count & " |", LabelStartingWith(w, "Rows: ").Text)

                metrics.SelectedIndex = 1
                Assert.NotNull(LabelStartingWith(w, metrics.Items(1).Text & " — "))
            End Using
        End Using
    End Sub

    ' Job 62: the certification centre states the readiness and lists the certified areas.
    <Fact>
    Public Sub CertificationCenterStatesReadinessAndDescribesTheSelectedArea()
        Using w As New TestWindow()
            Using ZenleNorCertification.AttachCenter(w.Window)
                Assert.NotNull(LabelStartingWith(w, "Commercial readiness: "))
                Dim areas = Controls(Of DRAVOLIOListView)(w).Single()
                Assert.True(areas.Items.Count > 1)
                areas.SelectedIndex = 1
                Assert.Contains("ZenleNor owner: ", LabelStartingWith(w, areas.Items(1).Text & ": ").Text)
            End Using
        End Using
    End Sub

    ' Job 63: manifests and a visual-capture PNG are exported to files; PDF and printer are reported as not available.
    <Fact>
    Public Sub OutputExportsManifestsAndVisualCaptureAndRefusesPdfAndPrinter()
        Dim dir = NewTempDir()
        Try
            Dim output = DRAVOLIOApplication.Create().Output
            Dim readiness = output.ExportReadinessManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.File(Path.Combine(dir, "readiness.json")))
            Assert.True(readiness.Succeeded, readiness.Summary)
            Assert.Contains("notAvailableCapabilityCount", File.ReadAllText(readiness.ArtifactPath))
            Dim catalog = output.ExportCapabilityCatalogManifest(DRAVOLIOOutputFormat.PlainText)
            Assert.True(catalog.Succeeded AndAlso catalog.Content.Length > 0)

            Dim png = output.ExportVisualCapturePng(DRAVOLIOOutputTarget.Directory(dir))
            Assert.True(png.Succeeded, png.Summary & " " & String.Join(" ", png.Details))
            Dim bytes = File.ReadAllBytes(png.ArtifactPath)
            Assert.Equal({&H89, &H50, &H4E, &H47}, bytes.Take(4).Select(Function(b) CInt(b)).ToArray())
            Using decoded = SKBitmap.Decode(bytes)
                Assert.True(decoded.Width > 0 AndAlso decoded.Height > 0)
            End Using

            For Each request In {New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.PdfDocument, DRAVOLIOOutputFormat.Pdf, DRAVOLIOOutputTarget.Directory(dir)),
                                 New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.PrintJob, DRAVOLIOOutputFormat.Printer, DRAVOLIOOutputTarget.Memory())}
                Dim result = output.Export(request)
                Assert.Equal(DRAVOLIOOutputOperationStatus.Unsupported, result.Status)
                Assert.Equal(DRAVOLIOOutputFailureReason.UnsupportedArtifact, result.FailureReason)
                Assert.False(output.CanExport(request.ArtifactKind, request.Format))
                Assert.Equal(DRAVOLIOOutputCapabilityStatus.NotAvailable, output.GetCapabilityCatalog().FindCapability(request.ArtifactKind, request.Format).Status)
            Next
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
            Assert.Equal(DRAVOLIOOutputFailureReason.MissingTarget, output.ExportChartFoundationManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.File("  ")).FailureReason)
            Assert.Equal(DRAVOLIOOutputFailureReason.InvalidRequest, output.Export(Nothing).FailureReason)
            Assert.Equal(DRAVOLIOOutputFailureReason.UnsupportedFormat, output.Export(New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.VisualCapture, DRAVOLIOOutputFormat.Json, Nothing)).FailureReason)
            Assert.Equal(DRAVOLIOOutputFailureReason.ScenarioNotFound, output.ExportVisualCapturePng(Nothing, DRAVOLIOOutputOptions.ForVisualCapture("no-such-scenario")).FailureReason)

            Dim target = DRAVOLIOOutputTarget.File(Path.Combine(dir, "report.txt"))
            File.WriteAllText(target.FilePath, "kept")
            Dim refused = output.ExportReportPreviewManifest(DRAVOLIOOutputFormat.PlainText, target, New DRAVOLIOOutputOptions(overwriteExisting:=False))
            Assert.Equal(DRAVOLIOOutputFailureReason.DestinationWriteFailed, refused.FailureReason)
            Assert.Equal("kept", File.ReadAllText(target.FilePath))
            Assert.True(output.ExportReportPreviewManifest(DRAVOLIOOutputFormat.PlainText, target).Succeeded)
            Assert.NotEqual("kept", File.ReadAllText(target.FilePath))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' Job 64: the settings window's size-profile section applies the chosen profile, saves it and closes.
    <Fact>
    Public Sub SettingsWindowAppliesAndSavesTheChosenSizeProfile()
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
                Nav.ClickAt(settingsForm, SegmentCenter(sw, picker, 2, 5))
                Assert.Equal("Selected: Comfortable. Press Apply to save. Current: Default.",
                             sw.Controls.GetSnapshot().OfType(Of DRAVOLIOLabel)().Single(Function(l) l.Text.StartsWith("Selected:")).Text)
                Assert.Equal(DRAVOLIOSizeProfileKind.Default, w.Window.Sizing.CurrentKind)

                Dim apply = sw.Controls.GetSnapshot().OfType(Of DRAVOLIOButton)().Single(Function(b) b.Text = "Apply")
                Dim r = sw.Geometry.ControlHitBoundsPx(apply)
                Nav.ClickAt(settingsForm, New Point(CInt(r.MidX), CInt(r.MidY)))

                Assert.Equal(DRAVOLIOSizeProfileKind.Comfortable, w.Window.Sizing.CurrentKind)
                Assert.Equal("Comfortable", IO.File.ReadAllText(file).Trim())
                Assert.Equal(DRAVOLIOApplicationSettingsCloseReason.Applied, session.CloseReason)
                Assert.True(session.IsDisposed)
                Assert.True(settingsForm.IsDisposed)
            Finally
                w.Window.Sizing.Use(kindBefore)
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
                Assert.Equal("Current size profile: Default. No pending changes.", status.Text)

                ' A profile switched elsewhere is followed while nothing is pending.
                w.Window.Sizing.Use(DRAVOLIOSizeProfileKind.Large)
                Assert.Equal("Current size profile: Large. No pending changes.", status.Text)

                w.Capture().Dispose()
                Nav.ClickAt(w, SegmentCenter(w.Window, picker, 2, 5))
                Assert.Equal("Selected: Comfortable. Press Apply to save. Current: Large.", status.Text)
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

    Private Shared Function Controls(Of T As DRAVOLIOControlBase)(w As TestWindow) As List(Of T)
        Return w.Window.Controls.GetSnapshot().OfType(Of T)().ToList()
    End Function

    Private Shared Function LabelStartingWith(w As TestWindow, prefix As String) As DRAVOLIOLabel
        Return Controls(Of DRAVOLIOLabel)(w).Single(Function(l) l.Text.StartsWith(prefix, StringComparison.Ordinal))
    End Function

    ' The size-profile picker's segments share its width equally.
    Private Shared Function SegmentCenter(window As DRAVOLIOApplicationWindow, picker As DRAVOLIOSegmentedControl, index As Integer, count As Integer) As Point
        Dim r = window.Geometry.ControlContentBoundsPx(picker)
        Return New Point(CInt(r.Left + r.Width * (index + 0.5F) / count), CInt(r.MidY))
    End Function

    Private Shared Function NewTempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "navtests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Class
