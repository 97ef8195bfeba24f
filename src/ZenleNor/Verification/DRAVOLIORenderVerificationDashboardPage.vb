' Builds and drives a dashboard page for render verification evidence: a list of registered
' component coverage rows, a system inventory table and, once a capture has been run by hand,
' baseline, current and diff PNG previews. Build creates the controls and lays them out, either in
' their own scrolling workspace or inside a page the caller supplies, and then fills a
' descriptor-only view without running any capture. The start button runs RefreshSnapshot, which
' calls DRAVOLIORenderVerification.CreateSnapshot with a progress reporter and then rebuilds the
' coverage list, the review queue, the metrics, the summary and the banner from the result. The
' two list views share coverage-entry objects through their item tags, and a suppression flag
' keeps their selections in step without each re-entering the other's handler. The selected
' coverage row and the preview-mode segment together decide which bitmap the image viewer shows.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports SkiaSharp
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Values
Imports ZenleNor.Presentation
Imports ZenleNor.TextInput

Namespace ZenleNor.Verification

    ''' <summary>
    ''' First-party ZenleNor page for official Render Verification PNG proof assets.
    '''
    ''' This page demonstrates direct ZenleNor usage: controls are created through
    ''' DRAVOLIOApplicationWindowControls and placed through the normal DRAVOLIOApplication page path.
    ''' It does not create DRAVOLIODashboardShell, DRAVOLIOTopBar, sidebars, or page chrome.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationDashboardPage
        Implements IDisposable

        ''' <summary>
        ''' Which image the viewer shows for the selected row. HandlePreviewModeChanged maps the
        ''' segment ids "baseline" and "current" to the first two values, and maps "diff" or any
        ''' other id to Difference.
        ''' </summary>
        Private Enum DRAVOLIORenderVerificationPreviewMode
            Baseline = 0
            Current = 1
            Difference = 2
        End Enum

        ''' <summary>
        ''' Adapts the capture gateway's IProgress callback to the page. Each Report is forwarded to
        ''' the owner's ReportProgress, which drops the report unless a capture progress handle is
        ''' open. An instance is created fresh for each capture run.
        ''' </summary>
        Private NotInheritable Class DashboardProgressReporter
            Implements IProgress(Of DRAVOLIORenderVerificationProgressInfo)

            Private ReadOnly _owner As DRAVOLIORenderVerificationDashboardPage

            Friend Sub New(owner As DRAVOLIORenderVerificationDashboardPage)
                _owner = owner
            End Sub

            ''' <summary>
            ''' A reporter built with a Nothing owner silently drops every report rather than
            ''' throwing.
            ''' </summary>
            Public Sub Report(value As DRAVOLIORenderVerificationProgressInfo) Implements IProgress(Of DRAVOLIORenderVerificationProgressInfo).Report
                If _owner IsNot Nothing Then
                    _owner.ReportProgress(value)
                End If
            End Sub
        End Class

        Private _window As DRAVOLIOApplicationWindow
        Private _title As DRAVOLIOTitle
        Private _description As DRAVOLIOLabel
        Private _status As DRAVOLIOLabel
        Private _statusBanner As DRAVOLIOStatusBanner

        Private _componentMetric As DRAVOLIOMetricCard
        Private _snapshotMetric As DRAVOLIOMetricCard
        Private _matchedMetric As DRAVOLIOMetricCard
        Private _failedMetric As DRAVOLIOMetricCard

        Private _verificationSummary As DRAVOLIOFormValidationSummary
        Private _reviewQueueStory As DRAVOLIOLabel
        Private _reviewQueueRows As DRAVOLIOListView
        Private _inventoryGrid As DRAVOLIODataGrid
        Private _details As DRAVOLIOLabel

        Private _productStory As DRAVOLIOLabel
        Private _elementCoverageRows As DRAVOLIOListView
        Private _targetStory As DRAVOLIOLabel
        Private _previewModeSelector As DRAVOLIOSegmentedControl

        Private _snapshotViewer As DRAVOLIOImageViewer

        Private _regenerate As DRAVOLIOButton
        Private _previousTarget As DRAVOLIOButton
        Private _nextTarget As DRAVOLIOButton
        Private _openOutputFolder As DRAVOLIOButton

        ''' <summary>
        ''' Result of the latest capture. It stays Nothing until Start is pressed, and it is reset
        ''' to Nothing when a capture fails. Most update methods branch on whether it is set, so the
        ''' page can show either a "not run" view or an evidence view.
        ''' </summary>
        Private _snapshot As DRAVOLIORenderVerificationSnapshot
        ''' <summary>
        ''' Descriptor-level coverage report. Its Entries are the objects stored in the Tag of each
        ''' item in both list views, and the two lists are matched by reference equality on these
        ''' objects.
        ''' </summary>
        Private _elementCoverage As DRAVOLIORenderVerificationElementCoverageReport
        Private _inventorySnapshot As DRAVOLIORenderVerificationInventorySnapshot
        Private _selectedEntryIndex As Integer = -1
        ''' <summary>
        ''' Starts at Difference so that it matches the "diff" segment that CreateControls
        ''' preselects. If one of the two defaults changes, the other must change with it, or the
        ''' first preview will not match the highlighted segment.
        ''' </summary>
        Private _selectedPreviewMode As DRAVOLIORenderVerificationPreviewMode = DRAVOLIORenderVerificationPreviewMode.Difference
        ''' <summary>
        ''' The last review-row count passed to ApplyReviewQueueLayoutState, clamped so that it is
        ''' never below zero.
        ''' </summary>
        Private _reviewQueueReviewCount As Integer

        ''' <summary>
        ''' Passed as is to CreateSnapshot. The open-folder button uses the snapshot's own
        ''' OutputDirectory, not this field, so it stays disabled in effect until a capture has
        ''' returned.
        ''' </summary>
        Private ReadOnly _outputDirectory As String
        ''' <summary>
        ''' When this is non-blank after trimming, it overrides the window's current theme for every
        ''' capture run (see ResolveSnapshotThemeId).
        ''' </summary>
        Private ReadOnly _explicitThemeId As String
        ''' <summary>
        ''' Holds a value only while RefreshSnapshot is running. ReportProgress checks it so that
        ''' reports arriving outside a run are ignored.
        ''' </summary>
        Private _captureProgress As DRAVOLIOApplicationProgressHandle
        ''' <summary>
        ''' Raised around programmatic SelectedIndex assignments, so that any selection-changed
        ''' event they trigger returns early in both list handlers instead of bouncing back and
        ''' forth between the two lists.
        ''' </summary>
        Private _suppressCoverageSelectionSync As Boolean
        Private _disposed As Boolean
        ''' <summary>
        ''' The number of review-queue rows shown before the list scrolls. Both the surface height
        ''' and the story text read this value.
        ''' </summary>
        Private Const ReviewQueueVisibleRowLimit As Integer = 4

        ''' <summary>
        ''' Null arguments are stored as empty strings, so later code can trim or test the length
        ''' without a null check.
        ''' </summary>
        Friend Sub New(outputDirectory As String, themeId As String)
            _outputDirectory = If(outputDirectory, String.Empty)
            _explicitThemeId = If(themeId, String.Empty)
        End Sub

        ''' <summary>
        ''' Standalone path: creates the controls together with the title header and wraps them in
        ''' the window's own vertically scrolling workspace. Controls must exist before layout, and
        ''' both must exist before the initial view is filled, because each step reads the fields
        ''' set by the step before it.
        ''' </summary>
        Friend Sub Build(window As DRAVOLIOApplicationWindow)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            _window = window
            CreateControls(includeHeader:=True)
            LayoutControls()
            InitializePendingSnapshotView()
        End Sub

        ''' <summary>
        ''' Embedded path: the caller owns the page builder, so no title is created or placed and no
        ''' scroll workspace is added. Otherwise it follows the same create, layout and initialize
        ''' order as the standalone overload.
        ''' </summary>
        Friend Sub Build(window As DRAVOLIOApplicationWindow, page As DRAVOLIOApplicationLayoutPageBuilder)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            _window = window
            CreateControls(includeHeader:=False)
            LayoutControls(page, includeHeader:=False)
            InitializePendingSnapshotView()
        End Sub

        ''' <summary>
        ''' Idempotent: the _disposed flag makes a second call return at once. It detaches every
        ''' handler that CreateControls attached, closes any progress operation still open, and
        ''' drops the references to the snapshot and coverage data so that their images can be
        ''' collected.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
            If _regenerate IsNot Nothing Then
                RemoveHandler _regenerate.Click, AddressOf HandleRegenerate
            End If

            If _previousTarget IsNot Nothing Then
                RemoveHandler _previousTarget.Click, AddressOf HandlePreviousTarget
            End If

            If _nextTarget IsNot Nothing Then
                RemoveHandler _nextTarget.Click, AddressOf HandleNextTarget
            End If

            If _openOutputFolder IsNot Nothing Then
                RemoveHandler _openOutputFolder.Click, AddressOf HandleOpenOutputFolder
            End If

            If _reviewQueueRows IsNot Nothing Then
                RemoveHandler _reviewQueueRows.SelectedIndexChanged, AddressOf HandleReviewQueueSelectionChanged
            End If

            If _elementCoverageRows IsNot Nothing Then
                RemoveHandler _elementCoverageRows.SelectedIndexChanged, AddressOf HandleElementCoverageSelectionChanged
            End If

            If _previewModeSelector IsNot Nothing Then
                RemoveHandler _previewModeSelector.SelectionChanged, AddressOf HandlePreviewModeChanged
            End If

            ' A capture may still hold an open progress handle. Closing it here keeps the progress
            ' UI from outliving the page.
            If _captureProgress IsNot Nothing Then
                _captureProgress.Close()
                _captureProgress = Nothing
            End If

            ' Clears the viewer before the snapshot reference is dropped, so the viewer no longer
            ' displays a bitmap that came from that snapshot.
            ClearImageViewers()
            _inventorySnapshot = Nothing
            _elementCoverage = Nothing
            _snapshot = Nothing
            _window = Nothing
        End Sub

        ''' <summary>
        ''' Creates every control through the window's control factory and wires its events. Nothing
        ''' is positioned here; LayoutControls places the controls afterwards. The title is created
        ''' only for the standalone path, so LayoutControls must check whether _title is Nothing.
        ''' </summary>
        Private Sub CreateControls(includeHeader As Boolean)
            If includeHeader Then
                _title = _window.Controls.AddTitle("Render Verification Dashboard", Nothing)
                _title.WithDefaultSize()
            End If

            _description = _window.Controls.AddLabel(
                "ZenleNor-owned PNG proof dashboard with baseline/current/diff previews. The page opens without running capture; press Start when you want to regenerate the official PNG evidence.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                    label.WordWrap = True
                End Sub)
            _description.WithDefaultSize()

            _status = _window.Controls.AddLabel(
                "PNG capture: not started",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Heading
                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _status.WithDefaultSize()

            _statusBanner = _window.Controls.AddStatusBanner(
                "PNG capture not started",
                "Component coverage is listed from DRAVOLIOComponentRegistry. PNG generation is started manually so opening the Showcase page stays lightweight.",
                DRAVOLIOToastTone.Info,
                Nothing)
            _statusBanner.WithDefaultSize()

            _componentMetric = _window.Controls.AddMetricCard(
                "Components",
                "0",
                Sub(card)
                    card.WithCompact(True)
                    card.WithSubtitle("registered descriptors")
                    card.WithTrendVisible(False)
                End Sub)
            _componentMetric.WithDefaultSize()

            _snapshotMetric = _window.Controls.AddMetricCard(
                "PNG snapshots",
                "Not run",
                Sub(card)
                    card.WithCompact(True)
                    card.WithSubtitle("baseline/current/diff entries")
                    card.WithTrendVisible(False)
                End Sub)
            _snapshotMetric.WithDefaultSize()

            _matchedMetric = _window.Controls.AddMetricCard(
                "Matched",
                "0",
                Sub(card)
                    card.WithCompact(True)
                    card.WithSubtitle("visual rows")
                    card.WithTrendVisible(False)
                    card.WithTone(DRAVOLIOToastTone.Success)
                End Sub)
            _matchedMetric.WithDefaultSize()

            _failedMetric = _window.Controls.AddMetricCard(
                "Changed",
                "0",
                Sub(card)
                    card.WithCompact(True)
                    card.WithSubtitle("baseline differences")
                    card.WithTrendVisible(False)
                    card.WithTone(DRAVOLIOToastTone.Danger)
                End Sub)
            _failedMetric.WithDefaultSize()

            _verificationSummary = _window.Controls.AddFormValidationSummary(
                "Verification summary",
                Sub(summary)
                    summary.AsPassiveInformation()
                End Sub)
            _verificationSummary.WithDefaultSize()

            _reviewQueueStory = _window.Controls.AddLabel(
                "Review queue is empty until PNG capture has run.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                    label.WordWrap = True
                End Sub)
            _reviewQueueStory.WithDefaultSize()

            _reviewQueueRows = _window.Controls.AddListView(
                Nothing,
                Sub(view)
                    view.WithDetailsView()
                    view.StandaloneChrome()
                    view.AddColumn("State", 110)
                    view.AddColumn("Component", 210)
                    view.AddColumn("Delta", 150)
                    view.AddColumn("Target / scenario", 330)
                    view.AddColumn("Evidence route", 180)
                    view.AddColumn("Meaning", 360)
                End Sub)
            ' The review queue starts with a hug-content size and stays hidden.
            ' ApplyReviewQueueLayoutState resizes it and makes it visible only when at least one
            ' row needs review.
            _reviewQueueRows.WithSize(ResolveReviewQueueSurfaceSize(0))
            _reviewQueueRows.Visible = False
            AddHandler _reviewQueueRows.SelectedIndexChanged, AddressOf HandleReviewQueueSelectionChanged

            ' The inventory grid's columns are defined once, in ConfigureInventoryGrid.
            ' RefreshInventoryReadModel adds row values in the same column order.
            _inventoryGrid = _window.Controls.AddDataGrid(
                Sub(grid)
                    grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell
                    ConfigureInventoryGrid(grid)
                End Sub)
            _inventoryGrid.WithDefaultSize()

            _productStory = _window.Controls.AddLabel(
                "Render Verification waits for manual PNG capture. Component descriptor coverage is loaded without touching baseline/current/diff files.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                    label.WordWrap = True
                End Sub)
            _productStory.WithDefaultSize()

            ' This list is the master selection: the Back and Next buttons, the review queue and
            ' the preview all work from its SelectedItem.
            _elementCoverageRows = _window.Controls.AddListView(
                Nothing,
                Sub(view)
                    view.WithDetailsView()
                    view.StandaloneChrome()
                    view.AddColumn("Component", 210)
                    view.AddColumn("Coverage", 150)
                    view.AddColumn("State", 120)
                    view.AddColumn("Route", 150)
                    view.AddColumn("Target / scenario", 280)
                    view.AddColumn("Evidence", 300)
                End Sub)
            _elementCoverageRows.WithDefaultSize()
            AddHandler _elementCoverageRows.SelectedIndexChanged, AddressOf HandleElementCoverageSelectionChanged

            _targetStory = _window.Controls.AddLabel(
                "Select a component row to inspect its Render Verification evidence route.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                    label.WordWrap = True
                End Sub)
            _targetStory.WithDefaultSize()

            ' The segment ids "baseline", "current" and "diff" are the strings that
            ' HandlePreviewModeChanged switches on. Renaming one here without renaming it there
            ' would make that segment fall back to Difference.
            _previewModeSelector = _window.Controls.AddSegmentedControl(
                New DRAVOLIOSegmentEntry() {
                    New DRAVOLIOSegmentEntry("baseline", "Baseline", Nothing),
                    New DRAVOLIOSegmentEntry("current", "Current", Nothing),
                    New DRAVOLIOSegmentEntry("diff", "Diff", Nothing)
                },
                Sub(selector)
                    selector.WithSelectedId("diff")
                End Sub)
            _previewModeSelector.WithDefaultSize()
            AddHandler _previewModeSelector.SelectionChanged, AddressOf HandlePreviewModeChanged

            _snapshotViewer = CreateImageViewer("Snapshot evidence", "Baseline / current / diff PNG")

            _details = _window.Controls.AddLabel(
                "The component list below is descriptor-level: it is built from DRAVOLIOComponentRegistry through DRAVOLIOQualityComponentCoverageMap and joined to Render Verification snapshot entries. No Showcase-owned or parallel component list is used.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Caption
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                    label.WordWrap = True
                End Sub)
            _details.WithDefaultSize()

            ' The caption starts as "Start PNG capture" and becomes "Regenerate PNG snapshots"
            ' after the first capture succeeds.
            _regenerate = _window.Controls.AddButton("Start PNG capture", Nothing)
            _regenerate.WithDefaultSize()
            AddHandler _regenerate.Click, AddressOf HandleRegenerate

            _previousTarget = _window.Controls.AddButton("Back component", Nothing)
            _previousTarget.WithDefaultSize()
            AddHandler _previousTarget.Click, AddressOf HandlePreviousTarget

            _nextTarget = _window.Controls.AddButton("Next component", Nothing)
            _nextTarget.WithDefaultSize()
            AddHandler _nextTarget.Click, AddressOf HandleNextTarget

            _openOutputFolder = _window.Controls.AddButton("Open output folder", Nothing)
            _openOutputFolder.WithDefaultSize()
            AddHandler _openOutputFolder.Click, AddressOf HandleOpenOutputFolder
        End Sub

        ''' <summary>
        ''' Every viewer made here has pinned chrome, contain fit and a visible footer. The page
        ''' creates a single viewer, whose title and subtitle are then rewritten for each preview.
        ''' </summary>
        Private Function CreateImageViewer(title As String, subtitle As String) As DRAVOLIOImageViewer
            Dim imageViewer As DRAVOLIOImageViewer = _window.Controls.AddImageViewer(
                title,
                subtitle,
                Sub(viewer)
                    viewer.WithChromeMode(DRAVOLIOImageViewerChromeMode.Pinned)
                    viewer.WithImageFitMode(DRAVOLIOImageViewerImageFitMode.Contain)
                    viewer.WithFooter(True)
                End Sub)
            imageViewer.WithDefaultSize()
            Return imageViewer
        End Function

        ''' <summary>
        ''' This overload wraps layout in a vertically scrolling workspace of the window and includes
        ''' the header.
        ''' </summary>
        Private Sub LayoutControls()
            ' The scroll key passed here is the same identifier string that RefreshSnapshot later
            ' passes when it opens the progress operation.
            _window.Controls.LayoutApplicationSurface(
                Sub(surface)
                    surface.Workspace(Sub(page) LayoutControls(page.EnableVerticalScrollInternal("DRAVOLIO.RenderVerification.Dashboard"), includeHeader:=True))
                End Sub)
        End Sub

        ''' <summary>
        ''' The order of the calls below is the top-to-bottom order on screen. The status banner,
        ''' the metric row, the inventory grid, the summary and the review queue come before the
        ''' action row, and the image viewer and coverage list come after it.
        ''' </summary>
        Private Sub LayoutControls(page As DRAVOLIOApplicationLayoutPageBuilder, includeHeader As Boolean)
            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            ' The presentation builder uses the Dashboard layout kind and the window's shell, and
            ' it wraps whichever page is passed in, whether that is the scroll workspace or the
            ' caller's page.
            Dim layout As DRAVOLIOPresentationPageBuilder = DRAVOLIOPresentationPage.Begin(page, DRAVOLIOApplicationPageLayoutKind.Dashboard, _window.Shell)

            If includeHeader AndAlso _title IsNot Nothing Then
                layout.Header(_title, Nothing)
            End If

            layout.SectionIntro(_description, _status)
            layout.FullWidth(_statusBanner, DRAVOLIOSize.FillWidth)

            ' A four-column grid with one card per column: component count, snapshot count,
            ' matched rows and changed rows.
            Dim metricGrid As DRAVOLIOApplicationLayoutGridBuilder = layout.Grid(4, DRAVOLIOLayoutSpacing.Medium)
            metricGrid.Add(_componentMetric, DRAVOLIOSize.FillWidth)
            metricGrid.Add(_snapshotMetric, DRAVOLIOSize.FillWidth)
            metricGrid.Add(_matchedMetric, DRAVOLIOSize.FillWidth)
            metricGrid.Add(_failedMetric, DRAVOLIOSize.FillWidth)

            layout.DataGridSurface(_inventoryGrid)
            layout.FullWidth(_verificationSummary, DRAVOLIOSize.FillWidth)
            layout.FullWidth(_reviewQueueStory, DRAVOLIOSize.FillWidth)
            ' FullWidthUsingControlSize keeps the height that ApplyReviewQueueLayoutState set on
            ' the control, so the queue grows with its row count up to the visible-row limit.
            layout.FullWidthUsingControlSize(_reviewQueueRows)
            layout.FullWidth(_productStory, DRAVOLIOSize.FillWidth)
            layout.FullWidth(_targetStory, DRAVOLIOSize.FillWidth)

            ' The four buttons keep their intrinsic size, and the preview-mode selector takes the
            ' rest of the row's width.
            layout.Actions(
                Sub(actions)
                    actions.Gap(DRAVOLIOLayoutSpacing.Medium).AlignStart().IntrinsicItemSize()
                    actions.Add(_regenerate, DRAVOLIOSize.Default)
                    actions.Add(_previousTarget, DRAVOLIOSize.Default)
                    actions.Add(_nextTarget, DRAVOLIOSize.Default)
                    actions.Add(_openOutputFolder, DRAVOLIOSize.Default)
                    actions.Add(_previewModeSelector, DRAVOLIOSize.FillWidth)
                End Sub)

            ' The viewer's height comes from the layout policy for a visual-proof surface rather
            ' than from the viewer's own default size.
            layout.FullWidth(_snapshotViewer, DRAVOLIOApplicationLayoutPolicy.ResolveControlSurfaceSize(DRAVOLIOApplicationControlSurfaceSizeKind.VisualProof))
            layout.FullWidth(_details, DRAVOLIOSize.FillWidth)
            layout.DataGridSurface(_elementCoverageRows)
        End Sub

        ''' <summary>
        ''' Fills everything that does not need a capture: the inventory table, the coverage rows
        ''' built with a Nothing snapshot, an empty review queue and the summary cards. Opening the
        ''' page therefore reads descriptors only and never produces PNG files.
        ''' </summary>
        Private Sub InitializePendingSnapshotView()
            If _window Is Nothing Then
                Return
            End If

            Try
                ' Opening the Showcase page is intentionally lightweight: do not execute
                ' DRAVOLIORenderVerification capture here. The operator starts PNG generation
                ' manually with the Start button when a proof snapshot is needed.
                _snapshot = Nothing
                _selectedEntryIndex = -1
                RefreshInventoryReadModel()
                ' Passing Nothing asks for descriptor-only coverage, so each row's SnapshotEntry
                ' has nothing to join to, and the preview for any row shows the "PNG capture has
                ' not run yet" subtitle.
                _elementCoverage = DRAVOLIORenderVerificationElementCoverageBuilder.BuildCurrent(Nothing)
                PopulateElementCoverageRows()
                PopulateReviewQueueRows()
                ' With no snapshot, this selects the first coverage row (or keeps the existing
                ' selection), so the target story is filled as soon as the page opens.
                SelectFirstTargetIfNeeded()
                UpdateProductStory()
                UpdateDashboardSummary()
                SetStatusBanner(
                    "PNG capture not started",
                    "The page is ready. Press Start PNG capture to generate baseline/current/diff proof assets through the official DRAVOLIORenderVerification gateway.",
                    DRAVOLIOToastTone.Info)
                ' The status line counts the components listed, for example "PNG capture: not
                ' started | 42 components listed" when the coverage report holds 42 components,
                ' and it shows "0" when coverage is missing.
                SetBusy(False, "PNG capture: not started | " & (If(_elementCoverage Is Nothing, "0", _elementCoverage.ComponentCount.ToString(CultureInfo.InvariantCulture))) & " components listed")
            Catch ex As Exception
                _inventorySnapshot = Nothing
                If _inventoryGrid IsNot Nothing Then
                    _inventoryGrid.DataView.ClearRows()
                    _inventoryGrid.DataView.Refresh()
                End If
                _elementCoverage = Nothing
                If _elementCoverageRows IsNot Nothing Then
                    _elementCoverageRows.ClearItems()
                End If
                If _reviewQueueRows IsNot Nothing Then
                    _reviewQueueRows.ClearItems()
                End If
                UpdateReviewQueueStory(0)
                ClearImageViewers()
                SetStatusBanner("Coverage load failed", ex.Message, DRAVOLIOToastTone.Danger)
                If _status IsNot Nothing Then
                    _status.Text = "PNG capture: not started; coverage load failed"
                End If
                If _verificationSummary IsNot Nothing Then
                    _verificationSummary.ClearMessages()
                    _verificationSummary.AddMessage("Coverage", "Component coverage could not be loaded: " & ex.Message, DRAVOLIOTextValidationState.Error)
                End If
            End Try
        End Sub


        ''' <summary>
        ''' Runs the whole capture synchronously inside the click handler. The controls stay
        ''' disabled through SetBusy until RefreshSnapshot's Finally block enables them again.
        ''' </summary>
        Private Sub HandleRegenerate(sender As Object, e As EventArgs)
            RefreshSnapshot("Generating PNG snapshots...")
        End Sub

        ''' <summary>
        ''' Steps the coverage selection back by one and wraps to the end. With 5 rows and row 0
        ''' selected, the index becomes -1 and wraps to 4. With nothing selected (-1), the index
        ''' becomes -2, which also wraps to the last row. The preview updates through the list's
        ''' SelectedIndexChanged handler.
        ''' </summary>
        Private Sub HandlePreviousTarget(sender As Object, e As EventArgs)
            If _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing OrElse _elementCoverageRows.Items.Count = 0 Then
                Return
            End If

            Dim index As Integer = _elementCoverageRows.SelectedIndex - 1
            If index < 0 Then
                index = _elementCoverageRows.Items.Count - 1
            End If

            _elementCoverageRows.SelectedIndex = index
        End Sub

        ''' <summary>
        ''' Steps the selection forward by one and wraps to the start. With 5 rows and row 4
        ''' selected, the index becomes 5 and wraps to 0. With nothing selected (-1), it moves to
        ''' row 0.
        ''' </summary>
        Private Sub HandleNextTarget(sender As Object, e As EventArgs)
            If _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing OrElse _elementCoverageRows.Items.Count = 0 Then
                Return
            End If

            Dim index As Integer = _elementCoverageRows.SelectedIndex + 1
            If index >= _elementCoverageRows.Items.Count Then
                index = 0
            End If

            _elementCoverageRows.SelectedIndex = index
        End Sub

        ''' <summary>
        ''' Driven by the user or by Back/Next: the review queue follows the coverage selection,
        ''' then the preview is redrawn. The early return stops re-entry while SelectCoverageEntry
        ''' itself is setting the coverage index.
        ''' </summary>
        Private Sub HandleElementCoverageSelectionChanged(sender As Object, e As EventArgs)
            If _suppressCoverageSelectionSync Then
                Return
            End If

            SyncReviewQueueSelectionFromCoverage()
            UpdatePreviewFromSelection()
        End Sub

        ''' <summary>
        ''' Selecting a review-queue row moves the coverage list to the same entry object. The flag
        ''' check ignores the change event raised while SyncReviewQueueSelectionFromCoverage sets
        ''' the queue's index.
        ''' </summary>
        Private Sub HandleReviewQueueSelectionChanged(sender As Object, e As EventArgs)
            If _suppressCoverageSelectionSync OrElse _reviewQueueRows Is Nothing Then
                Return
            End If

            Dim selectedItem As DRAVOLIOListViewItem = _reviewQueueRows.SelectedItem
            Dim coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry = If(selectedItem Is Nothing, Nothing, TryCast(selectedItem.Tag, DRAVOLIORenderVerificationElementCoverageEntry))
            If coverageEntry Is Nothing Then
                Return
            End If

            SelectCoverageEntry(coverageEntry)
        End Sub

        ''' <summary>
        ''' A Nothing event argument or segment leaves selectedId empty, which falls to the Else
        ''' branch and selects Difference.
        ''' </summary>
        Private Sub HandlePreviewModeChanged(sender As Object, e As DRAVOLIOSegmentedControlSelectionChangedEventArgs)
            Dim selectedId As String = String.Empty
            If e IsNot Nothing AndAlso e.SelectedSegment IsNot Nothing Then
                selectedId = e.SelectedSegment.Id
            End If

            Select Case selectedId
                Case "baseline"
                    _selectedPreviewMode = DRAVOLIORenderVerificationPreviewMode.Baseline
                Case "current"
                    _selectedPreviewMode = DRAVOLIORenderVerificationPreviewMode.Current
                Case Else
                    _selectedPreviewMode = DRAVOLIORenderVerificationPreviewMode.Difference
            End Select

            UpdatePreviewFromSelection()
        End Sub

        ''' <summary>
        ''' Uses the output directory reported by the last successful snapshot. Before any capture,
        ''' or after a failed one, only a warning toast is shown.
        ''' </summary>
        Private Sub HandleOpenOutputFolder(sender As Object, e As EventArgs)
            If _snapshot Is Nothing OrElse String.IsNullOrWhiteSpace(_snapshot.OutputDirectory) Then
                _window.Services.Toasts.Warning("No Render Verification output folder is available yet. Run PNG capture first.", "Render Verification")
                Return
            End If

            Try
                ' CreateDirectory does nothing when the folder already exists, and it makes sure
                ' the shell has a real folder to open.
                Directory.CreateDirectory(_snapshot.OutputDirectory)
                ' UseShellExecute is needed so that the operating system opens the folder path in
                ' its file browser, rather than trying to run the path as an executable.
                Process.Start(New ProcessStartInfo() With {
                    .FileName = _snapshot.OutputDirectory,
                    .UseShellExecute = True
                })
            Catch ex As Exception
                _window.Services.Toasts.Failure("Could not open the Render Verification output folder: " & ex.Message, "Render Verification")
            End Try
        End Sub

        ''' <summary>
        ''' Picks the theme id for a capture in priority order: the trimmed constructor value, then
        ''' the trimmed current theme of the window, then an empty string. For example, an explicit
        ''' " dark " becomes "dark" and the window theme is not consulted.
        ''' </summary>
        Private Function ResolveSnapshotThemeId() As String
            Dim explicitThemeId As String = If(_explicitThemeId, String.Empty).Trim()
            If explicitThemeId.Length > 0 Then
                Return explicitThemeId
            End If

            If _window Is Nothing OrElse _window.Theme Is Nothing Then
                Return String.Empty
            End If

            Dim currentThemeId As String = (If(_window.Theme.CurrentId, String.Empty)).Trim()
            If currentThemeId.Length = 0 Then
                Return String.Empty
            End If

            Return currentThemeId
        End Function

        ''' <summary>
        ''' The full capture cycle: disable the controls, open a progress operation at 0, run
        ''' CreateSnapshot while the reporter forwards progress, mark 98 while the coverage is
        ''' built, then rebuild every view from the new snapshot. On failure the page falls back to
        ''' the descriptor-only view. In every case the Finally block closes the progress operation
        ''' and enables the controls again.
        ''' </summary>
        Private Sub RefreshSnapshot(statusText As String)
            If _window Is Nothing Then
                Return
            End If

            Dim snapshotProgress As DRAVOLIOApplicationProgressHandle = Nothing

            Try
                SetBusy(True, statusText)
                SetStatusBanner(
                    "Generating PNG snapshots",
                    "Render Verification is capturing official ZenleNor scenarios. The page remains a consumer of the DRAVOLIORenderVerification gateway.",
                    DRAVOLIOToastTone.Info)

                snapshotProgress = _window.Services.Progress.ShowOperation(
                    "Render Verification PNG capture",
                    statusText,
                    0,
                    "DRAVOLIO.RenderVerification.Dashboard")
                ' Publishing the handle in the field is what allows ReportProgress to forward the
                ' reports sent during CreateSnapshot.
                _captureProgress = snapshotProgress

                Dim progress As DashboardProgressReporter = New DashboardProgressReporter(Me)
                ' The blocking call that produces the PNG evidence. Every step after it reads
                ' _snapshot, so _snapshot must be assigned before the coverage is built.
                _snapshot = DRAVOLIORenderVerification.CreateSnapshot(_outputDirectory, progress, ResolveSnapshotThemeId())
                If snapshotProgress IsNot Nothing Then
                    ' CreateSnapshot's own reports drive the bar up to this point, and the
                    ' remaining read-model work is shown as 98 percent.
                    snapshotProgress.Update("Building component coverage read model...", 98)
                End If
                RefreshInventoryReadModel()
                ' Coverage is built after the snapshot so that each descriptor row can be joined
                ' to its snapshot entry. The review queue and the first-target selection both rely
                ' on that join.
                _elementCoverage = DRAVOLIORenderVerificationElementCoverageBuilder.BuildCurrent(_snapshot)
                PopulateElementCoverageRows()
                PopulateReviewQueueRows()
                UpdateProductStory()
                SelectFirstTargetIfNeeded()
                UpdateDashboardSummary()

                ' For example: "Visual proof: PASSED  |  10/10 snapshots matched; new baselines
                ' waiting review: 0; changed against baseline: 0; invalid: 0 | 42 components
                ' listed".
                Dim finalStatus As String = "Visual proof: " &
                    ResolveSnapshotStateText(_snapshot) & "  |  " &
                    BuildSnapshotCountsText(_snapshot) & " | " &
                    (If(_elementCoverage Is Nothing, "0", _elementCoverage.ComponentCount.ToString(CultureInfo.InvariantCulture))) & " components listed"

                SetBusy(False, finalStatus)
                _regenerate.Text = "Regenerate PNG snapshots"
                SetStatusBannerFromSnapshot()
                _window.Services.Toasts.Success("Render Verification PNG snapshot is ready.", "Render Verification")
            Catch ex As Exception
                _snapshot = Nothing
                _selectedEntryIndex = -1
                ' Tries to keep the descriptor-only coverage visible after a failed capture. A
                ' second failure here is swallowed, the lists are cleared, and the capture's own
                ' exception stays the one that is reported.
                Try
                    RefreshInventoryReadModel()
                    _elementCoverage = DRAVOLIORenderVerificationElementCoverageBuilder.BuildCurrent(Nothing)
                    PopulateElementCoverageRows()
                    PopulateReviewQueueRows()
                    SelectFirstTargetIfNeeded()
                    UpdateDashboardSummary()
                Catch
                    _elementCoverage = Nothing
                    If _elementCoverageRows IsNot Nothing Then
                        _elementCoverageRows.ClearItems()
                    End If
                    If _reviewQueueRows IsNot Nothing Then
                        _reviewQueueRows.ClearItems()
                    End If
                    UpdateReviewQueueStory(0)
                    If _inventoryGrid IsNot Nothing Then
                        _inventoryGrid.DataView.ClearRows()
                        _inventoryGrid.DataView.Refresh()
                    End If
                End Try
                UpdateProductStory()
                ClearImageViewers()

                If _status IsNot Nothing Then
                    _status.Text = "Snapshot: failed"
                End If

                SetStatusBanner("PNG capture failed", ex.Message, DRAVOLIOToastTone.Danger)

                If _details IsNot Nothing Then
                    _details.Text = "The host called DRAVOLIORenderVerification.AttachDashboard only; capture internals remain inside ZenleNor. Component rows, when available, still come from DRAVOLIOComponentRegistry and DRAVOLIOQualityComponentCoverageMap."
                End If

                _window.Services.Toasts.Failure(
                    "Render Verification snapshot failed: " & ex.Message,
                    "Render Verification")
            Finally
                ' The field is cleared before the handle is closed, so any report arriving late is
                ' dropped by ReportProgress instead of updating a closed handle.
                _captureProgress = Nothing
                If snapshotProgress IsNot Nothing Then
                    snapshotProgress.Close()
                End If

                ' A Nothing status text enables the controls again without overwriting the success
                ' or failure text already written to the status label.
                SetBusy(False, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Toggles all five interactive controls together, so the user cannot navigate, change the
        ''' preview mode or start a second capture during a run. A blank status text leaves the
        ''' label as it was.
        ''' </summary>
        Private Sub SetBusy(isBusy As Boolean, statusText As String)
            If _regenerate IsNot Nothing Then
                _regenerate.Enabled = Not isBusy
            End If

            If _previousTarget IsNot Nothing Then
                _previousTarget.Enabled = Not isBusy
            End If

            If _nextTarget IsNot Nothing Then
                _nextTarget.Enabled = Not isBusy
            End If

            If _openOutputFolder IsNot Nothing Then
                _openOutputFolder.Enabled = Not isBusy
            End If

            If _previewModeSelector IsNot Nothing Then
                _previewModeSelector.Enabled = Not isBusy
            End If

            If Not String.IsNullOrWhiteSpace(statusText) AndAlso _status IsNot Nothing Then
                _status.Text = statusText
            End If
        End Sub

        ''' <summary>
        ''' Null title or message values become empty strings, so the banner never receives Nothing.
        ''' </summary>
        Private Sub SetStatusBanner(title As String, message As String, tone As DRAVOLIOToastTone)
            If _statusBanner Is Nothing Then
                Return
            End If

            _statusBanner.Title = If(title, String.Empty)
            _statusBanner.Message = If(message, String.Empty)
            _statusBanner.Tone = tone
        End Sub

        ''' <summary>
        ''' Precedence: any failed or invalid row gives the Danger tone, else a snapshot that
        ''' requires approval gives Warning, else Success. For example, 0 failed, 0 invalid and
        ''' RequiresApproval set gives "Visual proof needs review".
        ''' </summary>
        Private Sub SetStatusBannerFromSnapshot()
            If _snapshot Is Nothing Then
                SetStatusBanner(
                    "PNG capture not started",
                    "Press Start PNG capture to generate the official baseline/current/diff evidence.",
                    DRAVOLIOToastTone.Info)
                Return
            End If

            Dim detail As String = BuildSnapshotCountsText(_snapshot) &
                ". Changed rows are baseline differences, not missing component images."
            If _snapshot.FailedCount > 0 OrElse _snapshot.InvalidCount > 0 Then
                SetStatusBanner("Visual proof FAILED", detail, DRAVOLIOToastTone.Danger)
            ElseIf _snapshot.RequiresApproval Then
                SetStatusBanner("Visual proof needs review", detail, DRAVOLIOToastTone.Warning)
            Else
                SetStatusBanner("Visual proof PASSED", detail, DRAVOLIOToastTone.Success)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the coverage list from the report in the report's order, one item per non-null
        ''' entry. Clearing the items first means that repeated calls never duplicate rows.
        ''' </summary>
        Private Sub PopulateElementCoverageRows()
            If _elementCoverageRows Is Nothing Then
                Return
            End If

            _elementCoverageRows.ClearItems()
            If _elementCoverage Is Nothing OrElse _elementCoverage.Entries Is Nothing Then
                Return
            End If

            For Each coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry In _elementCoverage.Entries
                If coverageEntry Is Nothing Then
                    Continue For
                End If

                ' Target column text: TargetId "T" with ScenarioId "S" gives "T / S", "T" alone
                ' gives "T", "S" alone gives "S", and neither gives "contract-only".
                Dim target As String = If(String.IsNullOrWhiteSpace(coverageEntry.TargetId),
                    If(String.IsNullOrWhiteSpace(coverageEntry.ScenarioId), "contract-only", coverageEntry.ScenarioId),
                    coverageEntry.TargetId & If(String.IsNullOrWhiteSpace(coverageEntry.ScenarioId), String.Empty, " / " & coverageEntry.ScenarioId))
                Dim evidence As String = If(String.IsNullOrWhiteSpace(coverageEntry.EvidenceKey), "<none>", coverageEntry.EvidenceKey)

                Dim item As DRAVOLIOListViewItem = DRAVOLIOListViewItem.Create(coverageEntry.ComponentTypeName).WithSubItems(New String() {
                    coverageEntry.CoverageKind.ToString(),
                    coverageEntry.StateText,
                    coverageEntry.EvidenceRouteText,
                    target,
                    evidence})
                ' The entry object itself goes into the Tag. Selection handlers recover it with
                ' TryCast and match the two lists by reference, not by text.
                item.Tag = coverageEntry
                _elementCoverageRows.AddItem(item)
            Next
        End Sub

        ''' <summary>
        ''' Lists only the coverage entries whose state needs attention (see IsReviewQueueEntry),
        ''' and only after a capture has run. Every exit path updates the layout state and the story
        ''' text, so the queue's visibility always matches its row count.
        ''' </summary>
        Private Sub PopulateReviewQueueRows()
            If _reviewQueueRows Is Nothing Then
                Return
            End If

            _reviewQueueRows.ClearItems()
            ' Without a snapshot the queue stays empty and hidden, even though descriptor-only
            ' coverage may already contain MissingSnapshot rows.
            If _snapshot Is Nothing Then
                ApplyReviewQueueLayoutState(0)
                UpdateReviewQueueStory(0)
                Return
            End If

            If _elementCoverage Is Nothing OrElse _elementCoverage.Entries Is Nothing Then
                ApplyReviewQueueLayoutState(0)
                UpdateReviewQueueStory(0)
                Return
            End If

            Dim reviewCount As Integer = 0
            For Each coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry In _elementCoverage.Entries
                If coverageEntry Is Nothing OrElse Not IsReviewQueueEntry(coverageEntry) Then
                    Continue For
                End If

                Dim snapshotEntry As DRAVOLIORenderVerificationEntry = coverageEntry.SnapshotEntry
                ' Unlike the coverage list, a missing TargetId shows as "<contract>" and the
                ' scenario is still appended. For example, ScenarioId "S" alone gives "<contract>
                ' / S".
                Dim target As String = If(String.IsNullOrWhiteSpace(coverageEntry.TargetId), "<contract>", coverageEntry.TargetId)
                If Not String.IsNullOrWhiteSpace(coverageEntry.ScenarioId) Then
                    target &= " / " & coverageEntry.ScenarioId
                End If

                Dim route As String = If(String.IsNullOrWhiteSpace(coverageEntry.EvidenceRouteText), "<unknown>", coverageEntry.EvidenceRouteText)
                ' Entries with no joined snapshot row, such as MissingSnapshot, show "No PNG row"
                ' instead of a pixel delta.
                Dim deltaText As String = If(snapshotEntry Is Nothing, "No PNG row", FormatDelta(snapshotEntry))
                Dim item As DRAVOLIOListViewItem = DRAVOLIOListViewItem.Create(coverageEntry.StateText).WithSubItems(New String() {
                    coverageEntry.ComponentTypeName,
                    deltaText,
                    target,
                    route,
                    ResolveReviewQueueMeaning(coverageEntry)})
                item.Tag = coverageEntry
                _reviewQueueRows.AddItem(item)
                reviewCount += 1
            Next

            ApplyReviewQueueLayoutState(reviewCount)
            UpdateReviewQueueStory(reviewCount)
        End Sub

        ''' <summary>
        ''' Three texts: no snapshot, some rows to review (for example "3 row(s) need visual review"
        ''' together with the visible-row limit), or a clean run with no rows to review.
        ''' </summary>
        Private Sub UpdateReviewQueueStory(reviewCount As Integer)
            If _reviewQueueStory Is Nothing Then
                Return
            End If

            If _snapshot Is Nothing Then
                _reviewQueueStory.Text = "Review queue" & Environment.NewLine &
                    "No visual review rows are available yet. Run PNG capture when you want to compare current proof assets with the approved baseline."
                Return
            End If

            If reviewCount > 0 Then
                _reviewQueueStory.Text = "Review queue" & Environment.NewLine &
                    reviewCount.ToString(CultureInfo.InvariantCulture) & " row(s) need visual review. The queue shows up to " &
                    ReviewQueueVisibleRowLimit.ToString(CultureInfo.InvariantCulture) &
                    " row(s) and scrolls for the rest; selecting a row jumps to its baseline/current/diff evidence."
                Return
            End If

            _reviewQueueStory.Text = "Review queue" & Environment.NewLine &
                "No rows need visual review. The current snapshot rows are clean against the approved baseline."
        End Sub

        ''' <summary>
        ''' Stores the count, clamped at zero, and then sizes and shows the queue. Any count of zero
        ''' or less hides it.
        ''' </summary>
        Private Sub ApplyReviewQueueLayoutState(reviewCount As Integer)
            _reviewQueueReviewCount = Math.Max(0, reviewCount)

            If _reviewQueueRows IsNot Nothing Then
                _reviewQueueRows.WithSize(ResolveReviewQueueSurfaceSize(_reviewQueueReviewCount))
                _reviewQueueRows.Visible = _reviewQueueReviewCount > 0
            End If
        End Sub

        ''' <summary>
        ''' The height is capped at four visible rows. With a hypothetical row height of 40 and 7
        ''' review rows, visibleRows is min(4, 7) = 4 and the preferred height is 32 + 160 + 16 =
        ''' 208, raised to the list view's minimum if that is larger. The result is FillWidth offset
        ''' by the difference between this height and the viewport height the metrics helper
        ''' computes for all 7 rows.
        ''' </summary>
        Private Shared Function ResolveReviewQueueSurfaceSize(reviewCount As Integer) As DRAVOLIOSize
            If reviewCount <= 0 Then
                Return DRAVOLIOSize.HugContent
            End If

            Dim visibleRows As Integer = Math.Min(ReviewQueueVisibleRowLimit, Math.Max(1, reviewCount))
            Dim rowHeight As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Large)
            Const headerHeight As Single = 32.0F
            Const surfaceChrome As Single = 16.0F
            Dim preferredHeight As Single = headerHeight + (rowHeight * CSng(visibleRows)) + surfaceChrome
            ' Keeps a one-row queue from shrinking below the list view's minimum height.
            preferredHeight = Math.Max(DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewMinimumSize().Height, preferredHeight)

            Dim preferredViewportHeight As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewPreferredViewportHeight(
                Math.Max(1, reviewCount),
                rowHeight,
                True,
                headerHeight)
            Return DRAVOLIOSize.FillWidth.OffsetHeight(preferredHeight - preferredViewportHeight)
        End Function

        ''' <summary>
        ''' The five states that put an entry in the review queue. Any other state, including a
        ''' Nothing entry, is treated as not needing review. FindFirstReviewQueueCoverageRowIndex
        ''' uses the same test, so the two always agree.
        ''' </summary>
        Private Shared Function IsReviewQueueEntry(coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry) As Boolean
            If coverageEntry Is Nothing Then
                Return False
            End If

            Select Case coverageEntry.State
                Case DRAVOLIORenderVerificationElementCoverageState.Changed,
                     DRAVOLIORenderVerificationElementCoverageState.Invalid,
                     DRAVOLIORenderVerificationElementCoverageState.VisualReview,
                     DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot,
                     DRAVOLIORenderVerificationElementCoverageState.Unclassified
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Gives the fixed explanation shown in the queue's Meaning column for each review state. A
        ''' state outside the five review states falls back to the entry's own Summary.
        ''' </summary>
        Private Shared Function ResolveReviewQueueMeaning(coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry) As String
            If coverageEntry Is Nothing Then
                Return String.Empty
            End If

            Select Case coverageEntry.State
                Case DRAVOLIORenderVerificationElementCoverageState.Changed
                    Return "Current PNG differs from an approved baseline. Review the diff: approve the new baseline only if the visual change is intentional."
                Case DRAVOLIORenderVerificationElementCoverageState.Invalid
                    Return "The snapshot row is invalid and should be treated as a blocking Render Verification problem."
                Case DRAVOLIORenderVerificationElementCoverageState.VisualReview
                    Return "A new baseline was seeded and needs human approval before the run can become a clean pass."
                Case DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot
                    Return "The component descriptor expects a visual capture, but no snapshot row was joined."
                Case DRAVOLIORenderVerificationElementCoverageState.Unclassified
                    Return "The component descriptor is not classified into a trusted proof route."
                Case Else
                    Return coverageEntry.Summary
            End Select
        End Function

        ''' <summary>
        ''' Finds the coverage row whose Tag is the same object and selects it while the suppression
        ''' flag is set. Because the handler is suppressed, the preview is refreshed here directly.
        ''' If no row matches, nothing changes.
        ''' </summary>
        Private Sub SelectCoverageEntry(coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry)
            If coverageEntry Is Nothing OrElse _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing Then
                Return
            End If

            For i As Integer = 0 To _elementCoverageRows.Items.Count - 1
                Dim item As DRAVOLIOListViewItem = _elementCoverageRows.Items(i)
                If item Is Nothing Then
                    Continue For
                End If

                Dim itemEntry As DRAVOLIORenderVerificationElementCoverageEntry = TryCast(item.Tag, DRAVOLIORenderVerificationElementCoverageEntry)
                If ReferenceEquals(itemEntry, coverageEntry) Then
                    ' The flag is reset in a Finally block, so an exception thrown by the
                    ' selection change cannot leave both lists ignoring their events for good.
                    _suppressCoverageSelectionSync = True
                    Try
                        _elementCoverageRows.SelectedIndex = i
                    Finally
                        _suppressCoverageSelectionSync = False
                    End Try

                    UpdatePreviewFromSelection()
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Mirrors the coverage selection into the review queue. If the selected entry is not in
        ''' the queue, for example a matched row, the queue keeps its previous selection. The index
        ''' is only set when it differs, to avoid a redundant change event.
        ''' </summary>
        Private Sub SyncReviewQueueSelectionFromCoverage()
            If _reviewQueueRows Is Nothing OrElse _reviewQueueRows.Items Is Nothing OrElse _elementCoverageRows Is Nothing Then
                Return
            End If

            Dim selectedItem As DRAVOLIOListViewItem = _elementCoverageRows.SelectedItem
            Dim coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry = If(selectedItem Is Nothing, Nothing, TryCast(selectedItem.Tag, DRAVOLIORenderVerificationElementCoverageEntry))
            If coverageEntry Is Nothing Then
                Return
            End If

            Dim reviewIndex As Integer = -1
            For i As Integer = 0 To _reviewQueueRows.Items.Count - 1
                Dim item As DRAVOLIOListViewItem = _reviewQueueRows.Items(i)
                If item IsNot Nothing AndAlso ReferenceEquals(TryCast(item.Tag, DRAVOLIORenderVerificationElementCoverageEntry), coverageEntry) Then
                    reviewIndex = i
                    Exit For
                End If
            Next

            If reviewIndex >= 0 AndAlso _reviewQueueRows.SelectedIndex <> reviewIndex Then
                _suppressCoverageSelectionSync = True
                Try
                    _reviewQueueRows.SelectedIndex = reviewIndex
                Finally
                    _suppressCoverageSelectionSync = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Returns the index of the first coverage row whose entry needs review, scanning in list
        ''' order, or -1 when none does or the list is missing.
        ''' </summary>
        Private Function FindFirstReviewQueueCoverageRowIndex() As Integer
            If _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing Then
                Return -1
            End If

            For i As Integer = 0 To _elementCoverageRows.Items.Count - 1
                Dim item As DRAVOLIOListViewItem = _elementCoverageRows.Items(i)
                If IsReviewQueueEntry(If(item Is Nothing, Nothing, TryCast(item.Tag, DRAVOLIORenderVerificationElementCoverageEntry))) Then
                    Return i
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Defines the five read-only inventory columns: area, metric, value, state and source.
        ''' RefreshInventoryReadModel passes its row values positionally in this order.
        ''' </summary>
        Private Sub ConfigureInventoryGrid(grid As DRAVOLIODataGrid)
            If grid Is Nothing Then
                Return
            End If

            Dim dataView As DRAVOLIODataView = grid.DataView
            dataView.ClearRows()
            dataView.ClearColumns()

            Dim areaColumn As DRAVOLIODataGridColumn = dataView.AddColumn("area", "Area")
            areaColumn.WidthDip = 180
            areaColumn.IsReadOnly = True

            Dim metricColumn As DRAVOLIODataGridColumn = dataView.AddColumn("metric", "Metric")
            metricColumn.WidthDip = 170
            metricColumn.IsReadOnly = True

            Dim valueColumn As DRAVOLIODataGridColumn = dataView.AddColumn("value", "Value")
            valueColumn.WidthDip = 140
            valueColumn.IsReadOnly = True
            valueColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right

            Dim stateColumn As DRAVOLIODataGridColumn = dataView.AddColumn("state", "State")
            stateColumn.WidthDip = 120
            stateColumn.IsReadOnly = True

            Dim sourceColumn As DRAVOLIODataGridColumn = dataView.AddColumn("source", "Source")
            sourceColumn.WidthDip = 330
            sourceColumn.IsReadOnly = True

            dataView.Refresh()
        End Sub

        ''' <summary>
        ''' Rebuilds the inventory table from a fresh builder snapshot. The rows come from facts;
        ''' metric summaries are used only when no fact row was added. A Nothing snapshot produces a
        ''' single "unavailable" row, so the table is never left blank.
        ''' </summary>
        Private Sub RefreshInventoryReadModel()
            If _inventoryGrid Is Nothing Then
                Return
            End If

            _inventorySnapshot = DRAVOLIORenderVerificationInventorySnapshotBuilder.Build()
            Dim dataView As DRAVOLIODataView = _inventoryGrid.DataView
            dataView.ClearRows()

            If _inventorySnapshot Is Nothing Then
                dataView.AddRow("System inventory", "Status", "unavailable", "Review", "DRAVOLIORenderVerificationInventorySnapshotBuilder")
                dataView.Refresh()
                Return
            End If

            If _inventorySnapshot.Facts IsNot Nothing Then
                For Each fact As DRAVOLIORenderVerificationInventoryFact In _inventorySnapshot.Facts
                    If fact Is Nothing Then
                        Continue For
                    End If

                    dataView.AddRow(
                        fact.Category,
                        fact.Name,
                        fact.Value,
                        fact.State,
                        ResolveInventoryFactSource(fact.Category))
                Next
            End If

            ' The fallback is checked against the rows actually added. A Facts list that contains
            ' only Nothing items therefore still falls through to the metrics.
            If dataView.Rows.Count = 0 AndAlso _inventorySnapshot.Metrics IsNot Nothing Then
                For Each metric As DRAVOLIORenderVerificationInventoryMetric In _inventorySnapshot.Metrics
                    If metric Is Nothing Then
                        Continue For
                    End If

                    dataView.AddRow(
                        metric.Name,
                        "Summary",
                        metric.Value,
                        metric.State,
                        metric.Boundary)
                Next
            End If

            dataView.Refresh()
        End Sub

        ''' <summary>
        ''' Maps a trimmed fact category to the text shown in the Source column. Any category not
        ''' listed, including Nothing, is attributed to the inventory snapshot builder.
        ''' </summary>
        Private Shared Function ResolveInventoryFactSource(category As String) As String
            Select Case (If(category, String.Empty)).Trim()
                Case "Theme Studio"
                    Return "JalriRexStudio.CreateSnapshot"
                Case "Render Verification"
                    Return "TargetCatalog + SceneRegistry"
                Case "Localization / RTL"
                    Return "DRAVOLIOLocalization.CreateSnapshot"
                Case "Motion + Policy"
                    Return "DRAVOLIOMotionSystem + Render policy"
                Case Else
                    Return "DRAVOLIORenderVerificationInventorySnapshotBuilder"
            End Select
        End Function
        ''' <summary>
        ''' Writes the narrative label: a "not run" paragraph before any capture, otherwise the
        ''' snapshot state (for example "FAILED") followed by the coverage report's own summary
        ''' text.
        ''' </summary>
        Private Sub UpdateProductStory()
            If _productStory Is Nothing Then
                Return
            End If

            If _snapshot Is Nothing Then
                _productStory.Text = "Product proof" & Environment.NewLine &
                    Environment.NewLine &
                    "PNG capture has not run during this page visit. Component descriptor coverage and the system inventory table are already available from ZenleNor-owned read models, but baseline/current/diff previews stay empty until Start PNG capture is pressed."
                Return
            End If

            Dim stateText As String = ResolveSnapshotStateText(_snapshot)
            Dim coverageText As String = If(_elementCoverage Is Nothing, "Component coverage is not available yet.", _elementCoverage.Summary)
            _productStory.Text = "Product proof" & Environment.NewLine &
                Environment.NewLine &
                "The official snapshot is " & stateText & ". Baseline, current, and diff PNG assets stay ZenleNor-owned, while this dashboard presents readable evidence and system inventory through ZenleNor read models instead of a readable PNG dashboard card." & Environment.NewLine &
                Environment.NewLine &
                "Component coverage" & Environment.NewLine &
                coverageText
        End Sub

        ''' <summary>
        ''' Chooses the initial coverage selection after the lists are rebuilt. With a snapshot, it
        ''' jumps to the first row that needs review. Otherwise it keeps the current selection, or
        ''' picks row 0 when nothing is selected. An empty list clears the preview and explains why.
        ''' </summary>
        Private Sub SelectFirstTargetIfNeeded()
            If _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing OrElse _elementCoverageRows.Items.Count = 0 Then
                _selectedEntryIndex = -1
                ClearImageViewers()
                If _targetStory IsNot Nothing Then
                    _targetStory.Text = "No registered component coverage row is available for preview."
                End If
                Return
            End If

            ' When a capture has run, the first problem row is shown in preference to row 0. The
            ' review queue is synced explicitly, and the preview follows through the coverage
            ' list's change event.
            If _snapshot IsNot Nothing Then
                Dim firstReviewIndex As Integer = FindFirstReviewQueueCoverageRowIndex()
                If firstReviewIndex >= 0 Then
                    _elementCoverageRows.SelectedIndex = firstReviewIndex
                    SyncReviewQueueSelectionFromCoverage()
                    Return
                End If
            End If

            ' Setting index 0 relies on the list's change event to sync the queue and draw the
            ' preview.
            If _elementCoverageRows.SelectedIndex < 0 Then
                _elementCoverageRows.SelectedIndex = 0
            Else
                SyncReviewQueueSelectionFromCoverage()
                UpdatePreviewFromSelection()
            End If
        End Sub

        ''' <summary>
        ''' Refreshes the three summary surfaces from the current _snapshot and _elementCoverage, so
        ''' both fields must already hold the new values.
        ''' </summary>
        Private Sub UpdateDashboardSummary()
            UpdateMetricCards()
            UpdateVerificationSummary()
            SetStatusBannerFromSnapshot()
        End Sub

        Private Sub UpdateMetricCards()
            Dim coverageCount As Integer = If(_elementCoverage Is Nothing, 0, _elementCoverage.ComponentCount)
            Dim entryCount As Integer = If(_snapshot Is Nothing, 0, _snapshot.EntryCount)
            Dim passedCount As Integer = If(_snapshot Is Nothing, 0, _snapshot.PassedCount)
            ' "Changed" counts failed plus invalid snapshot rows. For example, 3 failed and 1
            ' invalid show 4. The card turns Danger when either this count or the coverage changed
            ' count is above zero, and Neutral otherwise.
            Dim changedSnapshotCount As Integer = If(_snapshot Is Nothing, 0, _snapshot.FailedCount + _snapshot.InvalidCount)
            Dim changedCoverageCount As Integer = If(_elementCoverage Is Nothing, 0, _elementCoverage.ChangedCount)

            If _componentMetric IsNot Nothing Then
                ' The trend text reads "N blocking" and switches the tone to Warning when any
                ' blocking coverage rows exist. It stays blank when there is no coverage report.
                _componentMetric.SetMetric(
                    "Components",
                    coverageCount.ToString(CultureInfo.InvariantCulture),
                    "registered descriptors",
                    If(_elementCoverage Is Nothing, String.Empty, _elementCoverage.BlockingCount.ToString(CultureInfo.InvariantCulture) & " blocking"),
                    If(_elementCoverage IsNot Nothing AndAlso _elementCoverage.BlockingCount > 0, DRAVOLIOToastTone.Warning, DRAVOLIOToastTone.Info))
            End If

            If _snapshotMetric IsNot Nothing Then
                _snapshotMetric.SetMetric(
                    "PNG snapshots",
                    If(_snapshot Is Nothing, "Not run", entryCount.ToString(CultureInfo.InvariantCulture)),
                    "baseline/current/diff entries",
                    If(_snapshot Is Nothing, "manual start", ResolveSnapshotStateText(_snapshot)),
                    If(_snapshot Is Nothing, DRAVOLIOToastTone.Info, ResolveSnapshotTone(_snapshot)))
            End If

            If _matchedMetric IsNot Nothing Then
                _matchedMetric.SetMetric(
                    "Matched",
                    passedCount.ToString(CultureInfo.InvariantCulture),
                    "visual rows",
                    If(_snapshot Is Nothing, "pending", "passed"),
                    DRAVOLIOToastTone.Success)
            End If

            If _failedMetric IsNot Nothing Then
                _failedMetric.SetMetric(
                    "Changed",
                    changedSnapshotCount.ToString(CultureInfo.InvariantCulture),
                    "baseline differences",
                    changedCoverageCount.ToString(CultureInfo.InvariantCulture) & " changed components",
                    If(changedSnapshotCount > 0 OrElse changedCoverageCount > 0, DRAVOLIOToastTone.Danger, DRAVOLIOToastTone.Neutral))
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the summary from scratch: one snapshot message, one coverage message, and a
        ''' coverage-graph message when the report carries a graph.
        ''' </summary>
        Private Sub UpdateVerificationSummary()
            If _verificationSummary Is Nothing Then
                Return
            End If

            _verificationSummary.ClearMessages()
            ' The snapshot message follows the same precedence as the banner: not run, then failed
            ' or invalid, then requires approval, then passed.
            If _snapshot Is Nothing Then
                _verificationSummary.AddMessage(
                    "Capture",
                    "PNG generation is intentionally manual. Press Start PNG capture when you want to regenerate the official proof assets.",
                    DRAVOLIOTextValidationState.Information)
            ElseIf _snapshot.FailedCount > 0 OrElse _snapshot.InvalidCount > 0 Then
                _verificationSummary.AddMessage(
                    "Snapshot",
                    "Visual proof changed against existing baselines: " & _snapshot.FailedCount.ToString(CultureInfo.InvariantCulture) & " changed and " & _snapshot.InvalidCount.ToString(CultureInfo.InvariantCulture) & " invalid entries. This is a baseline-review error, not missing component coverage; the Review queue lists the affected rows.",
                    DRAVOLIOTextValidationState.Error)
            ElseIf _snapshot.RequiresApproval Then
                _verificationSummary.AddMessage(
                    "Snapshot",
                    "Visual proof generated " & _snapshot.SeededCount.ToString(CultureInfo.InvariantCulture) & " new baseline item(s); approval/review is required before this becomes a clean pass.",
                    DRAVOLIOTextValidationState.Warning)
            Else
                _verificationSummary.AddMessage(
                    "Snapshot",
                    "Visual proof passed against the approved baseline.",
                    DRAVOLIOTextValidationState.Success)
            End If

            If _elementCoverage Is Nothing Then
                _verificationSummary.AddMessage(
                    "Coverage",
                    "Component descriptor coverage is unavailable.",
                    DRAVOLIOTextValidationState.Warning)
            Else
                Dim coverageText As String = _elementCoverage.ComponentCount.ToString(CultureInfo.InvariantCulture) &
                    " component descriptor(s), " &
                    _elementCoverage.MissingSnapshotCount.ToString(CultureInfo.InvariantCulture) &
                    " missing snapshot row(s), " &
                    _elementCoverage.UnclassifiedCount.ToString(CultureInfo.InvariantCulture) &
                    " unclassified row(s)."
                ' Blocking coverage rows make the message an Error.
                Dim coverageState As DRAVOLIOTextValidationState = If(_elementCoverage.BlockingCount > 0,
                    DRAVOLIOTextValidationState.Error,
                    DRAVOLIOTextValidationState.Success)
                ' Before any capture, missing snapshot rows are expected, so the message is
                ' downgraded to Information. This overrides the Error case as well. For example,
                ' no snapshot with 5 missing rows and 2 blocking rows still shows Information.
                If _snapshot Is Nothing AndAlso _elementCoverage.MissingSnapshotCount > 0 Then
                    coverageState = DRAVOLIOTextValidationState.Information
                End If

                _verificationSummary.AddMessage(
                    "Coverage",
                    coverageText,
                    coverageState)

                If _elementCoverage.GraphReport IsNot Nothing Then
                    If _elementCoverage.GraphReport.IsComplete Then
                        _verificationSummary.AddMessage(
                            "Coverage graph",
                            "Coverage graph is complete.",
                            DRAVOLIOTextValidationState.Success)
                    Else
                        _verificationSummary.AddMessage(
                            "Coverage graph",
                            "Coverage graph has " & _elementCoverage.GraphReport.FindingCount.ToString(CultureInfo.InvariantCulture) & " finding(s).",
                            DRAVOLIOTextValidationState.Warning)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Redraws the viewer and the target story from the selected coverage row and the current
        ''' preview mode. The three selection handlers call it, and so does
        ''' SelectFirstTargetIfNeeded. With no selection, the viewer is cleared and a prompt is
        ''' shown.
        ''' </summary>
        Private Sub UpdatePreviewFromSelection()
            If _elementCoverageRows Is Nothing Then
                Return
            End If

            Dim selectedItem As DRAVOLIOListViewItem = _elementCoverageRows.SelectedItem
            Dim coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry = If(selectedItem Is Nothing, Nothing, TryCast(selectedItem.Tag, DRAVOLIORenderVerificationElementCoverageEntry))
            If coverageEntry Is Nothing Then
                ClearImageViewers()
                If _targetStory IsNot Nothing Then
                    _targetStory.Text = "Select a registered component row to inspect its Render Verification coverage."
                End If
                Return
            End If

            Dim entry As DRAVOLIORenderVerificationEntry = coverageEntry.SnapshotEntry
            ' A descriptor row without a joined snapshot entry gets an empty viewer. The subtitle
            ' tells apart "capture not run" from "no preview for this row".
            If entry Is Nothing Then
                ClearImageViewers()
                If _snapshotViewer IsNot Nothing Then
                    _snapshotViewer.Title = "Snapshot evidence"
                    _snapshotViewer.Subtitle = If(_snapshot Is Nothing, "PNG capture has not run yet for this page visit.", "No PNG preview is attached to this descriptor row.")
                End If
            Else
                ' Each mode builds a new bitmap from the entry only when the matching image flag
                ' is set. Otherwise Nothing is passed and the viewer shows the mode's empty text.
                Select Case _selectedPreviewMode
                    Case DRAVOLIORenderVerificationPreviewMode.Baseline
                        SetViewerBitmap(_snapshotViewer, If(entry.HasBaselineImage, entry.CreateBaselineBitmap(), Nothing), "Approved baseline", entry.TargetName, "Baseline PNG is not available for this scenario.")
                    Case DRAVOLIORenderVerificationPreviewMode.Current
                        SetViewerBitmap(_snapshotViewer, If(entry.HasCurrentImage, entry.CreateCurrentBitmap(), Nothing), "Current capture", entry.DisplayName, "Current PNG is not available for this scenario.")
                    Case Else
                        ' Diff mode falls back in steps: the diff image if there is one, then the
                        ' full current capture, then an empty viewer.
                        If entry.HasDifferenceImage Then
                            SetViewerBitmap(_snapshotViewer, entry.CreateDifferenceBitmap(), "Visual difference", FormatDelta(entry), "Visual diff PNG is not available for this scenario.")
                        ElseIf entry.HasCurrentImage Then
                            Dim diffPreviewText As String = If(entry.DifferentPixelCount = 0,
                                "No diff PNG was needed — showing the complete current capture.",
                                "Diff PNG is not available — showing the complete current capture.")
                            SetViewerBitmap(_snapshotViewer, entry.CreateCurrentBitmap(), "Visual difference", diffPreviewText, "Current PNG is not available for this scenario.")
                        Else
                            Dim diffPreviewText As String = If(entry.DifferentPixelCount = 0,
                                "No visual difference — 0 changed pixels",
                                "Visual diff PNG is not available for this scenario.")
                            ' The bitmap is Nothing on this path, so SetViewerBitmap shows
                            ' diffPreviewText as the subtitle and does not use the delta text.
                            SetViewerBitmap(_snapshotViewer, Nothing, "Visual difference", FormatDelta(entry), diffPreviewText)
                        End If
                End Select
            End If

            ' The position is one-based against the report's ComponentCount. For example,
            ' SelectedIndex 2 of 42 components reads "Selected component 3 of 42".
            Dim selectedIndexText As String = String.Empty
            If _elementCoverageRows.SelectedIndex >= 0 AndAlso _elementCoverage IsNot Nothing Then
                selectedIndexText = "Selected component " & (_elementCoverageRows.SelectedIndex + 1).ToString(CultureInfo.InvariantCulture) &
                    " of " & _elementCoverage.ComponentCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine & Environment.NewLine
            End If

            Dim story As String = selectedIndexText &
                "Component: " & coverageEntry.ComponentTypeName & Environment.NewLine &
                "Category: " & coverageEntry.CategoryName & Environment.NewLine &
                "Coverage: " & coverageEntry.CoverageKind.ToString() & "  |  State: " & coverageEntry.StateText & Environment.NewLine &
                "Evidence route: " & If(String.IsNullOrWhiteSpace(coverageEntry.EvidenceRouteText), "<unknown>", coverageEntry.EvidenceRouteText) & Environment.NewLine &
                "Evidence: " & If(String.IsNullOrWhiteSpace(coverageEntry.EvidenceKey), "<none>", coverageEntry.EvidenceKey) & Environment.NewLine &
                "Target: " & If(String.IsNullOrWhiteSpace(coverageEntry.TargetId), "<contract-only>", coverageEntry.TargetId) & Environment.NewLine &
                "Scenario: " & If(String.IsNullOrWhiteSpace(coverageEntry.ScenarioId), "<contract-only>", coverageEntry.ScenarioId)

            ' Canvas size, review state and delta are added only when a snapshot entry is joined.
            If entry IsNot Nothing Then
                story &= Environment.NewLine &
                    "Canvas: " & entry.WidthPx.ToString(CultureInfo.InvariantCulture) & "x" & entry.HeightPx.ToString(CultureInfo.InvariantCulture) & " px" & Environment.NewLine &
                    "Review state: " & ResolveEntryVisualState(entry) & "  |  Delta: " & FormatDelta(entry)
            End If

            story &= Environment.NewLine & Environment.NewLine & coverageEntry.Summary

            If _targetStory IsNot Nothing Then
                _targetStory.Text = story
            End If

            If _details IsNot Nothing Then
                _details.Text = "The component list below is descriptor-level: it is built from DRAVOLIOComponentRegistry through DRAVOLIOQualityComponentCoverageMap, then joined to Render Verification snapshot entries and the coverage graph audit. No Showcase-owned or parallel component list is used."
            End If
        End Sub

        ''' <summary>
        ''' Shows a bitmap or an empty state in one call. When there is no viewer, the bitmap
        ''' created by the caller would have no holder, so it is disposed here. When the bitmap is
        ''' Nothing, the viewer is cleared and emptyText becomes the subtitle.
        ''' </summary>
        Private Shared Sub SetViewerBitmap(viewer As DRAVOLIOImageViewer, bitmap As SKBitmap, title As String, subtitle As String, emptyText As String)
            If viewer Is Nothing Then
                bitmap?.Dispose()
                Return
            End If

            If bitmap Is Nothing Then
                viewer.ClearImage()
                viewer.Title = title
                viewer.Subtitle = emptyText
                Return
            End If

            viewer.SetImage(bitmap, title, subtitle, True, True)
        End Sub

        ''' <summary>
        ''' Resets the single evidence viewer to its neutral title and prompt. Used on startup, on
        ''' failure, on dispose and whenever no row is selected.
        ''' </summary>
        Private Sub ClearImageViewers()
            ClearImageViewer(_snapshotViewer, "Snapshot evidence", "Select a Render Verification target to preview PNG assets")
        End Sub

        Private Shared Sub ClearImageViewer(viewer As DRAVOLIOImageViewer, title As String, subtitle As String)
            If viewer Is Nothing Then
                Return
            End If

            viewer.ClearImage()
            viewer.Title = title
            viewer.Subtitle = subtitle
        End Sub

        ''' <summary>
        ''' For example, 8 passed out of 10 entries, with 1 seeded, 1 failed and 0 invalid, gives
        ''' "8/10 snapshots matched; new baselines waiting review: 1; changed against baseline: 1;
        ''' invalid: 0".
        ''' </summary>
        Private Shared Function BuildSnapshotCountsText(snapshot As DRAVOLIORenderVerificationSnapshot) As String
            If snapshot Is Nothing Then
                Return "0/0 snapshots matched"
            End If

            Return snapshot.PassedCount.ToString(CultureInfo.InvariantCulture) & "/" &
                snapshot.EntryCount.ToString(CultureInfo.InvariantCulture) & " snapshots matched; new baselines waiting review: " &
                snapshot.SeededCount.ToString(CultureInfo.InvariantCulture) &
                "; changed against baseline: " &
                snapshot.FailedCount.ToString(CultureInfo.InvariantCulture) &
                "; invalid: " &
                snapshot.InvalidCount.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Precedence: failed or invalid rows give "FAILED", then approval gives "VISUAL REVIEW",
        ''' then Passed gives "PASSED". A snapshot that matches none of these also reads "VISUAL
        ''' REVIEW".
        ''' </summary>
        Private Shared Function ResolveSnapshotStateText(snapshot As DRAVOLIORenderVerificationSnapshot) As String
            If snapshot Is Nothing Then
                Return "Unavailable"
            End If

            If snapshot.FailedCount > 0 OrElse snapshot.InvalidCount > 0 Then
                Return "FAILED"
            End If

            If snapshot.RequiresApproval Then
                Return "VISUAL REVIEW"
            End If

            If snapshot.Passed Then
                Return "PASSED"
            End If

            Return "VISUAL REVIEW"
        End Function

        ''' <summary>
        ''' Follows the same precedence as ResolveSnapshotStateText, so the card's tone and its text
        ''' always agree.
        ''' </summary>
        Private Shared Function ResolveSnapshotTone(snapshot As DRAVOLIORenderVerificationSnapshot) As DRAVOLIOToastTone
            If snapshot Is Nothing Then
                Return DRAVOLIOToastTone.Info
            End If

            If snapshot.FailedCount > 0 OrElse snapshot.InvalidCount > 0 Then
                Return DRAVOLIOToastTone.Danger
            End If

            If snapshot.RequiresApproval Then
                Return DRAVOLIOToastTone.Warning
            End If

            If snapshot.Passed Then
                Return DRAVOLIOToastTone.Success
            End If

            Return DRAVOLIOToastTone.Warning
        End Function

        ''' <summary>
        ''' Maps each entry outcome to a one-word review state. Any outcome other than Passed,
        ''' BaselineSeeded or Failed reads "Invalid".
        ''' </summary>
        Private Shared Function ResolveEntryVisualState(entry As DRAVOLIORenderVerificationEntry) As String
            If entry Is Nothing Then
                Return "Unknown"
            End If

            Select Case entry.Outcome
                Case DRAVOLIORenderVerificationOutcome.Passed
                    Return "Matched"
                Case DRAVOLIORenderVerificationOutcome.BaselineSeeded
                    Return "Review"
                Case DRAVOLIORenderVerificationOutcome.Failed
                    Return "Changed"
                Case Else
                    Return "Invalid"
            End Select
        End Function

        ''' <summary>
        ''' The ratio is formatted as a percentage with five decimals. For example, 1234 changed
        ''' pixels at ratio 0.0012345 give "1234 px / 0.12345%".
        ''' </summary>
        Private Shared Function FormatDelta(entry As DRAVOLIORenderVerificationEntry) As String
            If entry Is Nothing Then
                Return "0 px / 0.00000%"
            End If

            Return entry.DifferentPixelCount.ToString(CultureInfo.InvariantCulture) & " px / " &
                entry.DifferenceRatio.ToString("0.00000%", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Called through DashboardProgressReporter while CreateSnapshot runs. Reports are dropped
        ''' unless a capture handle is open, and a blank status text is replaced with the generic
        ''' "Generating PNG snapshots..." message.
        ''' </summary>
        Private Sub ReportProgress(info As DRAVOLIORenderVerificationProgressInfo)
            If info Is Nothing OrElse _captureProgress Is Nothing Then
                Return
            End If

            Dim statusText As String = If(String.IsNullOrWhiteSpace(info.StatusText),
                "Generating PNG snapshots...",
                info.StatusText)
            _captureProgress.Update(statusText, info.Percent)
        End Sub

    End Class

End Namespace
