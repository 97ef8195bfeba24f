' Builds a read-only diagnostics page inside an application window. It fills a four-column metric
' list from a diagnostics snapshot and shows details for the selected row. Either Build overload
' stores the window, creates the controls, lays them out, then refreshes. The overload without a
' page builder lays out its own page with a title; the other places the controls into a caller's
' page builder without one. A refresh replaces _snapshot, then rebuilds the rows, the summary and
' the selection in that order, and any failure becomes an unavailable state plus an error dialog.
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Modules
Imports ZenleNor.Presentation

Namespace ZenleNor.DiagnosticsDashboard
Friend NotInheritable Class DRAVOLIODiagnosticsDashboardPage
    Implements IDisposable

    ''' <summary>
    ''' Passed as the owner key of every error dialog this page opens.
    ''' </summary>
    Private Const DialogOwnerKey As String = "DRAVOLIO.DiagnosticsDashboard.Page"

    Private _window As DRAVOLIOApplicationWindow
    Private _title As DRAVOLIOTitle
    Private _description As DRAVOLIOLabel
    Private _status As DRAVOLIOLabel
    Private _summary As DRAVOLIOLabel
    Private _metrics As DRAVOLIOListView
    Private _details As DRAVOLIOLabel
    Private _ownership As DRAVOLIOLabel
    Private _refresh As DRAVOLIOButton
    ''' <summary>
    ''' Latest snapshot from a successful refresh; rows, summary and details all read from it, and
    ''' it keeps its previous value when building a new one throws.
    ''' </summary>
    Private _snapshot As DRAVOLIODiagnosticsDashboardSnapshot
    ''' <summary>
    ''' Makes Dispose run its cleanup once; later calls return immediately.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Stand-alone form: creates the title, lays the page out through the window's own page layout,
    ''' and loads data with error dialogs enabled.
    ''' </summary>
    Friend Sub Build(ByVal window As DRAVOLIOApplicationWindow)
        If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))

        _window = window
        CreateControls(True)
        LayoutControls()
        RefreshDashboardSafely(True)
    End Sub

    ''' <summary>
    ''' Embedded form: the caller owns the page builder, so no title is created and the description
    ''' takes a full-width row instead of the header.
    ''' </summary>
    Friend Sub Build(ByVal window As DRAVOLIOApplicationWindow, ByVal page As DRAVOLIOApplicationLayoutPageBuilder)
        If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
        If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

        _window = window
        CreateControls(False)
        LayoutControls(page, False)
        RefreshDashboardSafely(True)
    End Sub

    ''' <summary>
    ''' Only creates and configures controls; the status, summary and details labels hold
    ''' placeholder text until the first refresh replaces it. The two handlers attached here are
    ''' removed in Dispose.
    ''' </summary>
    Private Sub CreateControls(ByVal includeHeader As Boolean)
        If includeHeader Then
            _title = _window.Controls.AddTitle("ZenleNor Diagnostics Dashboard", Nothing)
            _title.WithDefaultSize()
        End If
        _description =
            _window.Controls.AddLabel(
                "Read-only engineering visibility in product language: this ZenleNor-owned page aggregates existing PerformanceSystem, VirtualizationSystem, layout-owner, and baseline-benchmark facts. The host only attaches the page; it does not create counters, scan controls, or expose telemetry.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
        _description.WithDefaultSize()

        _status = _window.Controls.AddLabel("Diagnostics status: loading...", Sub(label)
                                                                                  label.LabelVariant = DRAVOLIOLabelVariant.Heading
                                                                                  label.TextRole = DRAVOLIOLabelTextRole.Primary
                                                                                  label.MultiLine = True
                                                                                  label.WordWrap = True
                                                                              End Sub)
        _status.WithDefaultSize()

        _summary = _window.Controls.AddLabel("Loading diagnostics metrics...", Sub(label)
                                                                                   label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                                                   label.TextRole = DRAVOLIOLabelTextRole.Primary
                                                                                   label.MultiLine = True
                                                                                   label.WordWrap = True
                                                                               End Sub)
        _summary.WithDefaultSize()

        _metrics =
            _window.Controls.AddListView(Nothing, Sub(view)
                                                      view.WithDetailsView()
                                                      view.StandaloneChrome()
                                                      view.AddColumn("Metric", 230.0F)
                                                      view.AddColumn("Value", 120.0F)
                                                      view.AddColumn("Source", 245.0F)
                                                      view.AddColumn("Meaning", 520.0F)
                                                  End Sub)
        _metrics.WithDefaultSize()
        AddHandler _metrics.SelectedIndexChanged, AddressOf HandleSelectionChanged

        _details =
            _window.Controls.AddLabel(
                "Select a metric to see which ZenleNor owner supplies it and why the row matters.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
        _details.WithDefaultSize()

        _ownership =
            _window.Controls.AddLabel(
                "Boundary: DiagnosticsDashboardSystem displays already-owned facts only. PerformanceSystem owns frame/render/invalidation counters, VirtualizationSystem owns realization facts, layout/application owners supply layout facts, and PerformanceSystem owns baseline benchmark evidence. No public telemetry API is opened.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Caption
                    label.TextRole = DRAVOLIOLabelTextRole.Muted
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
        _ownership.WithDefaultSize()

        _refresh = _window.Controls.AddButton("Refresh diagnostics", Nothing).AsPrimary()
        _refresh.WithDefaultSize()
        AddHandler _refresh.Click, AddressOf HandleRefresh
    End Sub

    Private Sub LayoutControls()
        ' Wraps the builder overload with the header turned on, so the title created by
        ' CreateControls(True) gets placed.
        _window.Controls.LayoutPage(Sub(page) LayoutControls(page, True))
    End Sub

    Private Sub LayoutControls(ByVal page As DRAVOLIOApplicationLayoutPageBuilder, ByVal includeHeader As Boolean)
        If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

        ' The calls inside this block set the top-to-bottom order: header or description, status
        ' and summary intro, metric grid, details, ownership note, then the refresh action.
        With DRAVOLIOPresentationPage.Begin(page, DRAVOLIOApplicationPageLayoutKind.Dashboard, _window.Shell)
            ' The null check keeps the header path from using a title that was never created when
            ' CreateControls ran with includeHeader False.
            If includeHeader AndAlso _title IsNot Nothing Then
                .Header(_title, _description)
            Else
                .FullWidth(_description, DRAVOLIOSize.FillWidth)
            End If

            .SectionIntro(_status, _summary)
            .DataGridSurface(_metrics)
            .FullWidth(_details, DRAVOLIOSize.FillWidth)
            .FullWidth(_ownership, DRAVOLIOSize.HugContent)
            .Actions(Sub(actions)
                         actions.Gap(DRAVOLIOLayoutSpacing.Medium).AlignCenter()
                         actions.Add(_refresh, DRAVOLIOSize.Default)
                     End Sub)
        End With
    End Sub

    ''' <summary>
    ''' A manual refresh reports failures in a dialog, like the initial load.
    ''' </summary>
    Private Sub HandleRefresh(ByVal sender As Object, ByVal e As EventArgs)
        RefreshDashboardSafely(True)
    End Sub

    ''' <summary>
    ''' Wrapped so that a failure while reading the selected row shows a dialog instead of escaping
    ''' the control's event.
    ''' </summary>
    Private Sub HandleSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            UpdateDetailsFromSelection()
        Catch ex As Exception
            ShowPageError("The selected diagnostics metric could not be displayed.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every caller in this class passes True. The unavailable state is set before the dialog
    ''' opens, so the labels already show the failure while the dialog is up.
    ''' </summary>
    Private Sub RefreshDashboardSafely(ByVal showDialogOnFailure As Boolean)
        Try
            RefreshDashboard()
        Catch ex As Exception
            SetUnavailableState("The diagnostics dashboard could not be refreshed.", ex)
            If showDialogOnFailure Then ShowPageError("The diagnostics dashboard could not be refreshed.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: rows and summary read the new _snapshot, and the selection step needs the
    ''' rows already in the list. If CreateCurrent throws, nothing after it runs and the old rows
    ''' stay.
    ''' </summary>
    Private Sub RefreshDashboard()
        _snapshot = DRAVOLIODiagnosticsDashboardBuilder.CreateCurrent(CreateHostLayoutSnapshot(), Nothing, Nothing)
        PopulateRows()
        UpdateSummary()
        SelectFirstRowIfNeeded()
    End Sub

    ''' <summary>
    ''' Created from the same fixed arguments on every refresh, so the host's layout facts never
    ''' change between refreshes.
    ''' </summary>
    Private Shared Function CreateHostLayoutSnapshot() As DRAVOLIODiagnosticsDashboardLayoutSnapshot
        Return DRAVOLIODiagnosticsDashboardLayoutSnapshot.FromCounts(0L, 8, "DRAVOLIODiagnosticsDashboardPageHost")
    End Function

    ''' <summary>
    ''' Clears before the snapshot check, so a missing snapshot leaves an empty list rather than
    ''' stale rows; null metrics are skipped.
    ''' </summary>
    Private Sub PopulateRows()
        If _metrics Is Nothing Then Return

        _metrics.ClearItems()
        If _snapshot Is Nothing Then Return

        For Each metric In _snapshot.Metrics
            If metric Is Nothing Then Continue For

            ' Warning wins over availability: a metric with IsWarning True and IsAvailable False
            ' shows "Warning", and "Unavailable" appears only when both are False.
            Dim status = If(metric.IsWarning, "Warning", If(metric.IsAvailable, "Ready", "Unavailable"))
            Dim item = DRAVOLIOListViewItem.Create(metric.Title).WithSubItems(New String() {metric.DisplayValue, metric.SourceName, status & " — " & metric.Description})
            ' The metric object is kept on the row so UpdateDetailsFromSelection can read it back
            ' from the selected item.
            item.Tag = metric
            _metrics.Add(item)
        Next
    End Sub

    Private Sub UpdateSummary()
        If _snapshot Is Nothing Then
            SetUnavailableState("No diagnostics snapshot is available.", Nothing)
            Return
        End If

        ' Checked from strongest to weakest: baseline-aware readiness first, then read-only
        ' readiness, otherwise partial.
        Dim readiness = If(_snapshot.ReadyForBaselineAwareDisplay,
            "baseline-aware display ready",
            If(_snapshot.ReadyForReadOnlyDisplay,
               "read-only display ready",
               "partial metrics available"))

        _status.Text = "Diagnostics status: " & readiness
        ' Counts use invariant culture. Example: 12 rows, 1 warning, render and layout present,
        ' virtualization and baseline absent gives "Rows: 12 | Warnings: 1 | Render: yes | Layout:
        ' yes | Virtualization: n/a | Baseline: n/a".
        _summary.Text = "Rows: " & _snapshot.MetricCount.ToString(Globalization.CultureInfo.InvariantCulture) &
            " | Warnings: " & _snapshot.WarningMetricCount.ToString(Globalization.CultureInfo.InvariantCulture) &
            " | Render: " & ResolveAvailability(_snapshot.HasRenderMetrics) &
            " | Layout: " & ResolveAvailability(_snapshot.HasLayoutMetrics) &
            " | Virtualization: " & ResolveAvailability(_snapshot.HasVirtualizationMetrics) &
            " | Baseline: " & ResolveAvailability(_snapshot.HasBaselineBenchmarkMetrics)
    End Sub

    ''' <summary>
    ''' With no rows, the details label gets a fixed message. With rows and no selection, row 0 is
    ''' selected and the details are left to HandleSelectionChanged. An existing selection is
    ''' redrawn directly so the details match the rebuilt rows.
    ''' </summary>
    Private Sub SelectFirstRowIfNeeded()
        If _metrics Is Nothing OrElse _snapshot Is Nothing OrElse _snapshot.MetricCount = 0 Then
            If _details IsNot Nothing Then _details.Text = "No diagnostics metrics are available."
            Return
        End If

        If _metrics.SelectedIndex < 0 Then
            _metrics.SelectedIndex = 0
        Else
            UpdateDetailsFromSelection()
        End If
    End Sub

    Private Sub UpdateDetailsFromSelection()
        If _metrics Is Nothing Then Return

        Dim selected = _metrics.SelectedItem
        ' A missing selection and a Tag that is not a diagnostics metric both fall back to the
        ' prompt text.
        Dim metric = If(selected Is Nothing, Nothing, TryCast(selected.Tag, DRAVOLIODiagnosticsDashboardMetric))
        If metric Is Nothing Then
            _details.Text = "Select a metric to see which ZenleNor owner supplies it and why the row matters."
            Return
        End If

        ' Boolean flags are shown with ToString, so they read True or False.
        _details.Text = metric.Title & " — " & metric.DisplayValue & Environment.NewLine &
            Environment.NewLine &
            "Source owner: " & metric.SourceName & Environment.NewLine &
            "Available: " & metric.IsAvailable.ToString() & " | Warning: " & metric.IsWarning.ToString() & Environment.NewLine &
            Environment.NewLine &
            metric.Description & Environment.NewLine &
            Environment.NewLine &
            "The host called DRAVOLIODiagnosticsDashboard.AttachDashboard only; metric contracts and aggregation remain inside ZenleNor."
    End Sub

    Private Sub SetUnavailableState(ByVal message As String, ByVal ex As Exception)
        If _status IsNot Nothing Then _status.Text = "Diagnostics status: unavailable"
        If _summary IsNot Nothing Then
            ' With message "Refresh failed." and an exception message "timeout", the summary reads
            ' "Refresh failed. Details: timeout"; a Nothing message falls back to the generic
            ' sentence.
            Dim details = If(ex Is Nothing, String.Empty, " Details: " & ex.Message)
            _summary.Text = If(message, "The diagnostics dashboard is unavailable.") & details
        End If
        If _details IsNot Nothing Then
            _details.Text = "The Diagnostics Dashboard kept ownership inside ZenleNor and did not fall back to demo-owned telemetry logic."
        End If
    End Sub

    ''' <summary>
    ''' Shows the dialog only while the window is set, not disposed and has services. Any exception
    ''' from the dialog call is swallowed, so an error report never throws out of an event handler.
    ''' </summary>
    Private Sub ShowPageError(ByVal message As String, ByVal ex As Exception)
        Try
            If _window IsNot Nothing AndAlso Not _window.IsDisposed AndAlso _window.Services IsNot Nothing Then
                _window.Services.Dialogs.Error(
                    If(message, "The Diagnostics Dashboard could not complete the requested action."),
                    "ZenleNor Diagnostics Dashboard",
                    If(ex Is Nothing, String.Empty, ex.Message),
                    DialogOwnerKey,
                    Nothing)
            End If
        Catch innerEx As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps a present metric group to "yes" and an absent one to "n/a" for the summary line.
    ''' </summary>
    Private Shared Function ResolveAvailability(ByVal available As Boolean) As String
        Return If(available, "yes", "n/a")
    End Function

    ''' <summary>
    ''' Detaches both handlers so the list and button stop calling into this page, and clears
    ''' _window, which makes ShowPageError skip dialogs afterwards. It does not remove the controls
    ''' it created.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        If _metrics IsNot Nothing Then RemoveHandler _metrics.SelectedIndexChanged, AddressOf HandleSelectionChanged
        If _refresh IsNot Nothing Then RemoveHandler _refresh.Click, AddressOf HandleRefresh
        _snapshot = Nothing
        _window = Nothing
    End Sub
End Class
End Namespace
