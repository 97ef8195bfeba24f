' Builds and runs a read-only certification status page for a DRAVOLIO application window, either
' as a standalone scrolling workspace with its own title or inside a page surface supplied by a
' host. Build creates every control through the window, lays the controls out through a
' presentation page, and then loads a manifest from ZenleNorCertification.CreateManifest. The
' manifest feeds the status and summary labels, a three-column list of certification areas whose
' rows carry their entry in Tag, and a details label that is rebuilt whenever the list selection
' changes. The refresh and selection handlers turn failures into an unavailable state and an error
' dialog, so exceptions do not leave the event. Dispose detaches both handlers and drops the
' window and manifest references.
Imports System.Globalization
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Application
Imports ZenleNor.Presentation
Imports ZenleNor.Layout

Namespace ZenleNor.Certification
    ''' <summary>
    ''' Owns the commercial certification page. Proof ownership stays inside ZenleNor.
    ''' The page remains readable for customers while still naming the internal owner that
    ''' keeps each fact honest.
    ''' </summary>
    Friend NotInheritable Class ZenleNorCertificationCenterPage
        Implements IDisposable

        ''' <summary>
        ''' Owner key handed to the window's error dialog service, so dialogs raised by this page
        ''' share one owner. The standalone layout passes the same text as its scroll key.
        ''' </summary>
        Private Const DialogOwnerKey As String = "DRAVOLIO.Certification.Center"

        ''' <summary>
        ''' Host window. Every control is created through its Controls collection, so it must be set
        ''' before CreateControls runs. Dispose clears it, which also stops ShowPageError from
        ''' opening dialogs.
        ''' </summary>
        Private _window As DRAVOLIOApplicationWindow
        ''' <summary>
        ''' Created only by the standalone Build. It stays Nothing when a host supplies the page,
        ''' and LayoutControls checks for that.
        ''' </summary>
        Private _title As DRAVOLIOTitle
        Private _description As DRAVOLIOLabel
        Private _status As DRAVOLIOLabel
        Private _summary As DRAVOLIOLabel
        Private _readiness As DRAVOLIOLabel
        ''' <summary>
        ''' Certification area list. Each row's Tag holds the ZenleNorCertificationEntry it was
        ''' built from, and the details label finds its entry that way.
        ''' </summary>
        Private _systems As DRAVOLIOListView
        Private _details As DRAVOLIOLabel
        Private _developerNote As DRAVOLIOLabel
        Private _refresh As DRAVOLIOButton
        ''' <summary>
        ''' Current manifest. It is Nothing before the first load, during a refresh, after a failed
        ''' CreateManifest and after Dispose. PopulateRows, UpdateSummary and SelectFirstRowIfNeeded
        ''' all treat Nothing as no data.
        ''' </summary>
        Private _manifest As ZenleNorCertificationManifest
        ''' <summary>
        ''' Makes Dispose run its cleanup once. A second call returns at once.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Creates the commercial readiness page under ZenleNor control.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Builds the Certification Center page and loads its current commercial manifest.
        ''' </summary>
        ''' <param name="window">Host window that owns the page.</param>
        Friend Sub Build(window As DRAVOLIOApplicationWindow)
            ' The order matters. The window is stored first because CreateControls adds controls
            ' through it, layout needs the controls to exist, and the first refresh writes into
            ' the labels and list that those steps created.
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))

            _window = window
            ' Standalone mode also creates the title, so the header slot can show it.
            CreateControls(includeHeader:=True)
            LayoutControls()
            ' A failed first load still leaves a usable page: the labels switch to the unavailable
            ' state and an error dialog is attempted.
            RefreshManifestSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' Populates a host-owned ZenleNor application page.
        ''' </summary>
        ''' <param name="window">Host window that owns the page.</param>
        ''' <param name="page">Host-owned application page surface.</param>
        Friend Sub Build(window As DRAVOLIOApplicationWindow, page As DRAVOLIOApplicationLayoutPageBuilder)
            ' Both arguments are checked before any state changes, so a Nothing page leaves
            ' _window unset.
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            ' Same sequence as the standalone Build, except that the title is never created and
            ' the controls go into the host's page instead of a new workspace.
            _window = window
            CreateControls(includeHeader:=False)
            LayoutControls(page, includeHeader:=False)
            RefreshManifestSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' Releases event subscriptions before window teardown.
        ''' </summary>
        Private Sub Dispose() Implements IDisposable.Dispose
            ' The flag is set before any cleanup, so repeated Dispose calls are harmless.
            If _disposed Then Exit Sub

            _disposed = True
            ' Handlers are removed with the same AddressOf targets used in CreateControls, so the
            ' list and button stop calling into this page after teardown. The controls themselves
            ' are left to the window.
            If _systems IsNot Nothing Then RemoveHandler _systems.SelectedIndexChanged, AddressOf HandleSelectionChanged
            If _refresh IsNot Nothing Then RemoveHandler _refresh.Click, AddressOf HandleRefresh
            ' With _window cleared, any later ShowPageError call finds no window and skips the
            ' dialog.
            _manifest = Nothing
            _window = Nothing
        End Sub

        ''' <summary>
        ''' Creates each control once through the window, with placeholder text. The status,
        ''' summary, readiness and details texts are replaced on the first refresh. Dispose undoes
        ''' both event subscriptions made here.
        ''' </summary>
        Private Sub CreateControls(includeHeader As Boolean)
            ' Without the header, _title stays Nothing and LayoutControls gives the description
            ' its own full-width row instead.
            If includeHeader Then
                _title = _window.Controls.AddTitle("ZenleNor Certification Center", Nothing)
                _title.WithDefaultSize()
            End If

            _description = _window.Controls.AddLabel(
                "Commercial readiness in plain language: this ZenleNor-owned page says what is ready, why it matters, and which ZenleNor system owns the proof. The demo only hosts this page; it does not run tests, read reports, or rebuild evidence.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    ' Every label here is multi-line with word wrap, so long sentences wrap to the
                    ' available width.
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _description.WithDefaultSize()

            ' Heading-style label for the readiness verdict. UpdateSummary prefixes it with
            ' "Commercial readiness: ", and SetUnavailableState replaces it whole.
            _status = _window.Controls.AddLabel(
                "Commercial status: loading...",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Heading
                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _status.WithDefaultSize()

            ' Receives BuildExecutiveSummary's text, or the failure message plus the exception
            ' message when loading fails.
            _summary = _window.Controls.AddLabel(
                "Loading the certification summary...",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _summary.WithDefaultSize()

            ' Receives the fixed checklist from BuildPlainReadinessNarrative: a heading and 22
            ' item lines, each on its own line.
            _readiness = _window.Controls.AddLabel(
                "Loading the certification areas...",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _readiness.WithDefaultSize()

            ' Details view with three columns. Their order must match the sub-item order in
            ' PopulateRows: area name, row status, then the customer value text. The widths 210,
            ' 100 and 620 give the long value text most of the room.
            _systems = _window.Controls.AddListView(Nothing,
                Sub(view)
                    view.WithDetailsView()
                    view.StandaloneChrome()
                    view.AddColumn("Certification area", 210.0F)
                    view.AddColumn("Status", 100.0F)
                    view.AddColumn("Customer value", 620.0F)
                End Sub)
            _systems.WithDefaultSize()
            ' Selection changes rebuild the details label through HandleSelectionChanged, which
            ' keeps exceptions inside the handler.
            AddHandler _systems.SelectedIndexChanged, AddressOf HandleSelectionChanged

            ' Starts with the same prompt that UpdateDetailsFromSelection restores when no entry
            ' is selected.
            _details = _window.Controls.AddLabel(
                "Select an area to see the simple customer message and the internal owner that protects it.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _details.WithDefaultSize()

            ' Caption-sized, muted note. It is laid out with HugContent rather than FillWidth.
            _developerNote = _window.Controls.AddLabel(
                "Internal proof remains available through gates and reports, but this page is intentionally product-readable. Core Showcase capability rows: Application Ownership, Chart, PropertyGrid, Advanced SearchBox, Surface Materials, Services, Diagnostics Dashboard, Application Architecture, Workflow Foundations, Report / Print, and Plugin / Module. Localization / RTL is hosted through the dedicated DRAVOLIOLocalizationRtl page. It is rendered with DRAVOLIO controls, DRAVOLIO layout, DRAVOLIO size intents, and PresentationSystem page slots.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Caption
                    label.TextRole = DRAVOLIOLabelTextRole.Muted
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _developerNote.WithDefaultSize()

            ' The only user-triggered reload. Each click reruns the full refresh, with a dialog on
            ' failure.
            _refresh = _window.Controls.AddButton("Refresh status", Nothing)
            _refresh.WithDefaultSize()
            AddHandler _refresh.Click, AddressOf HandleRefresh
        End Sub

        ''' <summary>
        ''' Standalone layout uses a vertically scrolling workspace of the window and includes the
        ''' header. The host-page Build passes its builder straight to the other overload.
        ''' </summary>
        Private Sub LayoutControls()
            ' The scroll-enabled page builder for the workspace goes to the shared overload with
            ' the header included, so both Build paths add the same slot sequence.
            _window.Controls.LayoutApplicationSurface(
                Sub(surface)
                    surface.Workspace(Sub(page) LayoutControls(page.EnableVerticalScrollInternal("DRAVOLIO.Certification.Center"), includeHeader:=True))
                End Sub)
        End Sub

        ''' <summary>
        ''' Places the controls into a dashboard-kind presentation page. Slots are added in this
        ''' order: header or description, status and summary as a section intro, readiness text, the
        ''' list as a data-grid surface, details, developer note, then the refresh action.
        ''' </summary>
        Private Sub LayoutControls(page As DRAVOLIOApplicationLayoutPageBuilder, includeHeader As Boolean)
            ' Guards the hosted path, where the page comes from the caller.
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            Dim presentationPage = DRAVOLIOPresentationPage.Begin(page, DRAVOLIOApplicationPageLayoutKind.Dashboard, _window.Shell)
            ' The title check covers a call whose title was never created, so Header never
            ' receives a Nothing title.
            If includeHeader AndAlso _title IsNot Nothing Then
                presentationPage.Header(_title, _description)
            Else
                ' In hosted mode, or without a title, the description gets a full-width row of its
                ' own instead of sharing the header slot.
                presentationPage.FullWidth(_description, DRAVOLIOSize.FillWidth)
            End If

            presentationPage.SectionIntro(_status, _summary)
            presentationPage.FullWidth(_readiness, DRAVOLIOSize.FillWidth)

            presentationPage.DataGridSurface(_systems)

            presentationPage.FullWidth(_details, DRAVOLIOSize.FillWidth)
            ' HugContent keeps the caption sized to its text, while the other text rows fill the
            ' width.
            presentationPage.FullWidth(_developerNote, DRAVOLIOSize.HugContent)
            presentationPage.Actions(Sub(actions)
                                         ' The medium gap and center alignment apply to the action
                                         ' row, which holds only the refresh button.
                                         actions.Gap(DRAVOLIOLayoutSpacing.Medium).AlignCenter()
                                         actions.Add(_refresh, DRAVOLIOSize.Default)
                                     End Sub)
        End Sub

        ''' <summary>
        ''' Click handler for the refresh button. RefreshManifestSafely handles failures, so nothing
        ''' escapes the click event.
        ''' </summary>
        Private Sub HandleRefresh(sender As Object, e As EventArgs)
            RefreshManifestSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' Wraps the details update so that an exception while building the text becomes an error
        ''' dialog instead of leaving the event handler.
        ''' </summary>
        Private Sub HandleSelectionChanged(sender As Object, e As EventArgs)
            Try
                UpdateDetailsFromSelection()
            Catch ex As Exception
                ShowPageError("The selected certification details could not be displayed.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Single entry point for loading. Every call here passes True, so a failure updates the
        ''' labels first and then tries to open a dialog. Writing the labels first means the page
        ''' shows the failure even when no dialog can be shown.
        ''' </summary>
        Private Sub RefreshManifestSafely(showDialogOnFailure As Boolean)
            Try
                RefreshManifest()
            Catch ex As Exception
                SetUnavailableState("The certification summary could not be refreshed.", ex)
                If showDialogOnFailure Then ShowPageError("The certification summary could not be refreshed.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Steps run in a fixed order: clear, load, rebuild the rows, rewrite the summary, then
        ''' settle the selection. The selection step reads the rows just added, so it must come
        ''' last.
        ''' </summary>
        Private Sub RefreshManifest()
            ' The previous manifest and its rows are cleared before the new manifest is created.
            ' If CreateManifest throws, the list stays empty while SetUnavailableState rewrites
            ' the labels, so no rows from the last good refresh sit under an unavailable status.
            _manifest = Nothing
            PopulateRows()
            ' On success the rows are rebuilt from the new manifest. Any exception from here on
            ' skips the remaining steps and lands in RefreshManifestSafely.
            _manifest = ZenleNorCertification.CreateManifest()
            PopulateRows()
            UpdateSummary()
            SelectFirstRowIfNeeded()
        End Sub

        ''' <summary>
        ''' Rebuilds the list from _manifest. It always clears first, so a Nothing manifest leaves
        ''' the list empty, and RefreshManifest relies on that to wipe old rows.
        ''' </summary>
        Private Sub PopulateRows()
            If _systems Is Nothing Then Exit Sub

            _systems.ClearItems()
            If _manifest Is Nothing Then Exit Sub

            For Each entry In _manifest.Entries
                ' Nothing entries are skipped, so the row count can be lower than Entries.Count.
                If entry Is Nothing Then Continue For
                ' The first column shows the friendly area name. The sub-items add the short
                ' status word and the short value text, in the column order set in CreateControls.
                Dim item = DRAVOLIOListViewItem.Create(ResolveAreaText(entry)) _
                    .WithSubItems(New String() {ResolveStatusText(entry.Status), ResolveProofText(entry)})
                ' Storing the entry itself in Tag lets UpdateDetailsFromSelection get it back from
                ' the selected row without another lookup.
                item.Tag = entry
                _systems.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Writes the three headline labels from _manifest. With no manifest it switches to the
        ''' unavailable state without throwing, so the summary still explains why nothing is listed.
        ''' </summary>
        Private Sub UpdateSummary()
            If _manifest Is Nothing Then
                SetUnavailableState("No ZenleNor certification manifest is available.", Nothing)
                Exit Sub
            End If

            ' For example, a Blocked manifest shows "Commercial readiness: Blocked", and a
            ' CertifiedWithMonitoring one shows "Commercial readiness: Pass with warnings".
            _status.Text = "Commercial readiness: " & ResolveMainStatusText(_manifest.Status)
            _summary.Text = BuildExecutiveSummary(_manifest)
            If _readiness IsNot Nothing Then _readiness.Text = BuildPlainReadinessNarrative(_manifest)
        End Sub

        ''' <summary>
        ''' Makes sure the details label has content after a refresh. An empty or missing manifest
        ''' shows a fixed message and selects nothing.
        ''' </summary>
        Private Sub SelectFirstRowIfNeeded()
            If _systems Is Nothing OrElse _manifest Is Nothing OrElse _manifest.Entries.Count = 0 Then
                If _details IsNot Nothing Then _details.Text = "No certification entries are available."
                Exit Sub
            End If

            ' With no selection, row 0 is selected and the details are left to the selection
            ' handler. When an index is already set it is not changed, so the details are rebuilt
            ' directly from the current selection.
            If _systems.SelectedIndex < 0 Then
                _systems.SelectedIndex = 0
            Else
                UpdateDetailsFromSelection()
            End If
        End Sub

        ''' <summary>
        ''' Builds the details text from the selected row's Tag entry. The area name, plain meaning
        ''' and owner come from the same SystemKey mappings used for the rows.
        ''' </summary>
        Private Sub UpdateDetailsFromSelection()
            If _systems Is Nothing Then Exit Sub

            Dim item = _systems.SelectedItem
            ' TryCast gives Nothing both when no row is selected and when the Tag is not an entry,
            ' and both cases fall back to the selection prompt.
            Dim entry = TryCast(If(item Is Nothing, Nothing, item.Tag), ZenleNorCertificationEntry)
            If entry Is Nothing Then
                _details.Text = "Select an area to see the simple customer message and the internal owner that protects it."
                Exit Sub
            End If

            ' Example layout: "DataGrid: " plus the plain meaning, a blank line, then "ZenleNor
            ' owner: DRAVOLIODataGrid." followed by the fixed internal-proof sentence.
            _details.Text =
                ResolveAreaText(entry) & ": " & ResolvePlainMeaning(entry) & Environment.NewLine & Environment.NewLine &
                "ZenleNor owner: " & ResolveOwnerText(entry) & ". The detailed gate/report names remain internal proof, not the main demo message."
        End Sub

        ''' <summary>
        ''' Puts every text label into a fixed failure state and leaves the list as it is. If
        ''' message is Nothing, a default sentence is used. For example, "The certification summary
        ''' could not be refreshed." with an exception message "timeout" becomes that sentence
        ''' followed by " Details: timeout". With ex Nothing, no details are appended.
        ''' </summary>
        Private Sub SetUnavailableState(message As String, ex As Exception)
            ' Each label is checked for Nothing, so the method writes only the controls that
            ' exist.
            If _status IsNot Nothing Then _status.Text = "Commercial status: unavailable"
            If _summary IsNot Nothing Then
                Dim detail = If(ex Is Nothing, String.Empty, " Details: " & ex.Message)
                _summary.Text = If(message, "The certification summary is unavailable.") & detail
            End If
            If _readiness IsNot Nothing Then _readiness.Text = "Certification areas could not be listed because the manifest is unavailable."
            If _details IsNot Nothing Then _details.Text = "The Certification Center kept ownership inside ZenleNor and did not fall back to demo-owned evidence logic."
        End Sub

        ''' <summary>
        ''' Opens an error dialog through the window's services only while the window is set, not
        ''' disposed and has services. Otherwise nothing is shown from here.
        ''' </summary>
        Private Sub ShowPageError(message As String, ex As Exception)
            Try
                If _window IsNot Nothing AndAlso Not _window.IsDisposed AndAlso _window.Services IsNot Nothing Then
                    ' The arguments are the message (with a default when Nothing), the fixed page
                    ' name, the exception message or an empty string, the page's owner key, and
                    ' Nothing.
                    _window.Services.Dialogs.Error(
                        If(message, "The Certification Center could not complete the requested action."),
                        "ZenleNor Certification Center",
                        If(ex Is Nothing, String.Empty, ex.Message),
                        DialogOwnerKey,
                        Nothing)
                End If
            Catch diagnosticFailure As Exception
                ' Do not let an error dialog failure damage the host session.
            End Try
        End Sub

        ''' <summary>
        ''' Composes the executive summary from counts plus a paragraph chosen by status.
        ''' CertifiedEntryCount comes from the manifest, while the monitored count is computed here
        ''' from EvidenceDeclared entries. For example, 28 certified out of 30 entries with 2
        ''' EvidenceDeclared gives "28 of 30 certification areas are gate-certified, and 2 area(s)
        ''' are declared evidence under monitoring".
        ''' </summary>
        Private Shared Function BuildExecutiveSummary(manifest As ZenleNorCertificationManifest) As String
            If manifest Is Nothing Then Return "No certification data is available."
            Dim monitoringCount = CountEntriesByStatus(manifest, ZenleNorCertificationStatus.EvidenceDeclared)
            ' Counts use the invariant culture, so digits and separators do not change with the
            ' user's culture.
            Dim audience = manifest.CertifiedEntryCount.ToString(CultureInfo.InvariantCulture) & " of " & manifest.Entries.Count.ToString(CultureInfo.InvariantCulture) & " certification areas are gate-certified"
            ' The monitoring clause is appended only when at least one entry is EvidenceDeclared.
            ' With none, the sentence stops after the certified count.
            If monitoringCount > 0 Then audience &= ", and " & monitoringCount.ToString(CultureInfo.InvariantCulture) & " area(s) are declared evidence under monitoring"

            Select Case manifest.Status
                Case ZenleNorCertificationStatus.Certified
                    ' Only the Certified and CertifiedWithMonitoring texts include the harness
                    ' baseline from ExpectedSdkHarnessCount.
                    Return "ZenleNor is ready to demonstrate because " & audience &
                        ". It proves performance discipline, Performance/Diagnostics orchestration, visual proof, component registry coverage, Size/Layout runtime verification, large-data readiness, a commercial DataGrid, governed floating UI, frozen SDK contract, Certification Orchestration closure, and active Showcase coverage. The SDK harness baseline remains " & manifest.ExpectedSdkHarnessCount.ToString(CultureInfo.InvariantCulture) & " tests, and the demo is only a host for the official ZenleNor page."
                Case ZenleNorCertificationStatus.CertifiedWithMonitoring
                    Return "ZenleNor can be demonstrated with warnings, not as a fully clean certificate, because " & audience &
                        ". Declared-only rows must stay visibly monitored until the Quality Orchestrator produces direct gate evidence for them. The SDK harness baseline remains " & manifest.ExpectedSdkHarnessCount.ToString(CultureInfo.InvariantCulture) & " tests."
                Case ZenleNorCertificationStatus.Blocked
                    ' The blocked text puts the verdict first and the counts sentence after it,
                    ' whereas the first two cases put the counts inside the verdict sentence.
                    Return "ZenleNor is not certified for demonstration because at least one evidence area is blocked. " &
                        audience & ". Fix the blocking gate/result before using this page as a clean certificate."
                ' Every other manifest status reads as incomplete, EvidenceDeclared included.
                Case Else
                    Return "ZenleNor certification is incomplete because the evidence surface or governance chain is not fully registered. " &
                        audience & "."
            End Select
        End Function

        ''' <summary>
        ''' Counts entries whose Status equals the given value and skips Nothing entries. A missing
        ''' manifest or entry list counts as 0.
        ''' </summary>
        Private Shared Function CountEntriesByStatus(manifest As ZenleNorCertificationManifest, status As ZenleNorCertificationStatus) As Integer
            If manifest Is Nothing OrElse manifest.Entries Is Nothing Then Return 0
            Dim count = 0
            For Each entry In manifest.Entries
                If entry IsNot Nothing AndAlso entry.Status = status Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' Returns a fixed checklist. The entries are never read, so only a Nothing manifest
        ''' changes the output.
        ''' </summary>
        Private Shared Function BuildPlainReadinessNarrative(manifest As ZenleNorCertificationManifest) As String
            If manifest Is Nothing Then Return "No certification areas are available."
            Dim lines = New List(Of String) From {
                "What the page proves:",
                "✓ Quality Orchestrator: lightweight gates now aggregate through one ZenleNor-owned evidence route.",
                "✓ Asset presence: required docs, scripts, samples, CI, packaging, and project assets are guarded before evidence is trusted.",
                "✓ Component coverage: every registered component descriptor must resolve to direct render, family render, or named contract/system proof evidence.",
                "✓ Render coverage graph: target catalog scenarios, capture scenes, and component coverage entries must match exactly.",
                "✓ Size/Layout runtime: responsive modes, runtime profiles, DPI conversion, tiny bounds, and hit/visual overflow contracts are probed through one gate.",
                "✓ Performance/Diagnostics orchestration: budgets, immutable snapshots, dashboard availability truth, layout/render refresh counters, virtualization bridge, and release certification are checked together.",
                "✓ Certification closure: the Certification Manifest must own every Quality Orchestrator gate before commercial status can be trusted.",
                "✓ Performance: the platform has budgets and regression protection instead of guesswork.",
                "✓ Visual proof: important screens have render-verification evidence instead of manual screenshots.",
                "✓ Large data: 100k-style list/data scenarios use the shared virtualization system.",
                "✓ DataGrid: columns, rows, editing, summaries, pinned/wide columns, and virtualization ownership are closed.",
                "✓ Floating UI: dialogs, menus, tooltips, toasts, and overlays are governed by FloatRuntime.",
                "✓ SDK API: the public contract is frozen, documented, and protected.",
                "✓ Business controls: Chart Dashboard and PropertyGrid Inspector are visible through public PageHost routes.",
                "✓ Search + Data: Advanced SearchBox is demonstrated with DataGrid binding and filter-token flow.",
                "✓ Surface materials: eligible broad surfaces update live through public surface-material gateways.",
                "✓ Services: dialogs, toasts, tooltips, context menus, progress, file picker, and file explorer are shown through Window.Services.",
                "✓ Diagnostics: read-only dashboard rows are visible through the ZenleNor-owned AttachDashboard host route without telemetry ownership in Showcase.",
                "✓ Application architecture: PageHost, ApplicationPage, SplitPane, FilterBar, FormRow, Gallery, Flow, and ActionGroup are visible as one product-facing architecture page.",
                "✓ Workflow foundations: Command / Action, Binding, and Validation capability boundaries are visible through public-safe action groups, inputs, validation visuals, and services.",
                "✓ Localization / RTL: culture, direction, mirrored layout, formatting, strings, and expansion facts are visible through DRAVOLIOLocalizationRtl.AttachPage without exposing localization internals.",
                "✓ Commercial Gate + SDK Harness: future changes must keep this chain valid."
            }

            ' Joining with Environment.NewLine puts each checklist item on its own line in the
            ' multi-line readiness label.
            Return String.Join(Environment.NewLine, lines)
        End Function

        ''' <summary>
        ''' Headline wording for the manifest status. Any value not listed here shows as
        ''' "Incomplete".
        ''' </summary>
        Private Shared Function ResolveMainStatusText(status As ZenleNorCertificationStatus) As String
            Select Case status
                Case ZenleNorCertificationStatus.Certified
                    Return "Certified — ready to show"
                Case ZenleNorCertificationStatus.CertifiedWithMonitoring
                    Return "Pass with warnings"
                Case ZenleNorCertificationStatus.EvidenceDeclared
                    Return "Declared evidence"
                Case ZenleNorCertificationStatus.Blocked
                    Return "Blocked"
                Case Else
                    Return "Incomplete"
            End Select
        End Function

        ''' <summary>
        ''' Shorter per-row wording for the Status column, with the same "Incomplete" fallback as
        ''' the headline mapping.
        ''' </summary>
        Private Shared Function ResolveStatusText(status As ZenleNorCertificationStatus) As String
            Select Case status
                Case ZenleNorCertificationStatus.Certified
                    Return "Ready"
                Case ZenleNorCertificationStatus.CertifiedWithMonitoring
                    Return "Ready + monitored"
                Case ZenleNorCertificationStatus.EvidenceDeclared
                    Return "Declared"
                Case ZenleNorCertificationStatus.Blocked
                    Return "Blocked"
                Case Else
                    Return "Incomplete"
            End Select
        End Function

        ''' <summary>
        ''' Maps a known SystemKey to a friendly area name. Unknown keys fall back to the entry's
        ''' DisplayName, so new entries still show a name without a change here.
        ''' </summary>
        Private Shared Function ResolveAreaText(entry As ZenleNorCertificationEntry) As String
            If entry Is Nothing Then Return "Unknown"

            ' The same key set is repeated in ResolveProofText, ResolveOwnerText and
            ' ResolvePlainMeaning. A key added to only some of them gives that entry a mix of
            ' custom and fallback texts.
            Select Case entry.SystemKey
                Case "quality-orchestrator" : Return "Quality Orchestrator"
                Case "quality-asset-presence" : Return "Quality assets"
                Case "architecture-validation" : Return "Architecture validation"
                Case "dead-path-closure" : Return "Dead paths"
                Case "component-coverage-map" : Return "Component coverage"
                Case "render-verification-coverage" : Return "Render coverage graph"
                Case "render-verification-readiness" : Return "Render readiness"
                Case "surface-material-proof" : Return "Surface material proof"
                Case "render-verification-element-coverage-closure" : Return "Render element coverage"
                Case "size-layout-runtime-verification" : Return "Size/Layout runtime"
                Case "size-layout-element-closure" : Return "Size/Layout elements"
                Case "localization-runtime-ownership" : Return "Localization runtime"
                Case "output-application-route" : Return "Output product"
                Case "performance-diagnostics-orchestration" : Return "Performance diagnostics"
                Case "performance" : Return "Performance"
                Case "render-verification" : Return "Visual proof"
                Case "virtualization" : Return "Large data"
                Case "datagrid" : Return "DataGrid"
                Case "floatruntime" : Return "Floating UI"
                Case "sdk-release-readiness" : Return "SDK API"
                Case "commercial-gate" : Return "Commercial gate"
                Case "sdk-harness" : Return "SDK tests"
                Case "showcase-pagehost-coverage" : Return "Showcase coverage gate"
                Case "showcase-business-controls" : Return "Chart + PropertyGrid"
                Case "showcase-search-datagrid" : Return "Search + DataGrid"
                Case "showcase-surface-materials" : Return "Surface Material Live Lab"
                Case "showcase-services" : Return "Services lab"
                Case "showcase-certification-refresh" : Return "Certification refresh"
                Case "showcase-diagnostics-dashboard" : Return "Diagnostics Dashboard"
                Case "showcase-layout-architecture" : Return "Application Architecture"
                Case "showcase-workflow-foundations" : Return "Workflow Foundations"
                Case "showcase-reportprint-foundation" : Return "Report / Print Foundation"
                Case "showcase-pluginmodule-foundation" : Return "Plugin / Module Foundation"
                Case "showcase-localization-rtl-host" : Return "Localization / RTL"
                Case Else : Return entry.DisplayName
            End Select
        End Function

        ''' <summary>
        ''' Short customer value text for the third column. Unknown keys fall back to entry.Summary.
        ''' </summary>
        Private Shared Function ResolveProofText(entry As ZenleNorCertificationEntry) As String
            If entry Is Nothing Then Return String.Empty

            Select Case entry.SystemKey
                Case "quality-orchestrator" : Return "Quality gates have one aggregator."
                Case "quality-asset-presence" : Return "Required assets are present or blocked."
                Case "architecture-validation" : Return "Architecture registry validation has no blockers."
                Case "dead-path-closure" : Return "Unowned source and parallel paths are blocked."
                Case "component-coverage-map" : Return "All descriptors have coverage classification."
                Case "render-verification-coverage" : Return "Targets, scenarios, and capture scenes are aligned."
                Case "render-verification-readiness" : Return "Target/scenario readiness is checked before capture."
                Case "surface-material-proof" : Return "Surface material proof maps to official visual scenarios."
                Case "render-verification-element-coverage-closure" : Return "Every descriptor has a dashboard evidence row."
                Case "size-layout-runtime-verification" : Return "Runtime size/layout facts are probed."
                Case "size-layout-element-closure" : Return "Registry, intrinsic, layout, and responsive facts match."
                Case "localization-runtime-ownership" : Return "Text lookup, RTL facts, and public host boundary are checked."
                Case "output-application-route" : Return "Public Output facade, capability catalog, chart/report manifests, product bundle, and unsupported PDF/print truth are checked."
                Case "performance-diagnostics-orchestration" : Return "Snapshots and dashboard truth are checked."
                Case "performance" : Return "Fast UI discipline is protected."
                Case "render-verification" : Return "Screens have visual proof."
                Case "virtualization" : Return "Huge data uses one shared engine."
                Case "datagrid" : Return "Commercial grid ownership is closed."
                Case "floatruntime" : Return "Dialogs and popups use one runtime."
                Case "sdk-release-readiness" : Return "SDK contract surface is frozen."
                Case "commercial-gate" : Return "Release gates protect the chain."
                Case "sdk-harness" : Return "Runtime harness baseline is stable."
                Case "showcase-pagehost-coverage" : Return "Visible pages are checked against public gateways."
                Case "showcase-business-controls" : Return "Charts and inspectors are visible."
                Case "showcase-search-datagrid" : Return "SearchBox strength is tied to data."
                Case "showcase-surface-materials" : Return "Surface material gateways are visible."
                Case "showcase-services" : Return "Official ZenleNor services are demonstrated."
                Case "showcase-certification-refresh" : Return "The center mirrors current Showcase strength."
                Case "showcase-diagnostics-dashboard" : Return "Read-only diagnostics are visible."
                Case "showcase-layout-architecture" : Return "Application architecture is visible."
                Case "showcase-workflow-foundations" : Return "Workflow boundaries are visible."
                Case "showcase-reportprint-foundation" : Return "Report / Print boundary is visible."
                Case "showcase-pluginmodule-foundation" : Return "Plugin / Module boundary is visible."
                Case "showcase-localization-rtl-host" : Return "Localization / RTL host page is visible."
                Case Else : Return entry.Summary
            End Select
        End Function

        ''' <summary>
        ''' Owner name used in the details text. Unknown keys fall back to ClosureContractName, so
        ''' the "ZenleNor owner:" sentence still names something.
        ''' </summary>
        Private Shared Function ResolveOwnerText(entry As ZenleNorCertificationEntry) As String
            If entry Is Nothing Then Return String.Empty

            Select Case entry.SystemKey
                Case "quality-orchestrator" : Return "CertificationSystem"
                Case "quality-asset-presence" : Return "CertificationSystem Gate"
                Case "architecture-validation" : Return "ArchitectureSystem Validator"
                Case "dead-path-closure" : Return "CertificationSystem Source Tree Gate"
                Case "component-coverage-map" : Return "CertificationSystem + ArchitectureSystem + RenderVerificationSystem"
                Case "render-verification-coverage" : Return "RenderVerificationSystem Coverage Audit"
                Case "render-verification-readiness" : Return "RenderVerificationSystem Readiness Gate"
                Case "surface-material-proof" : Return "RenderVerificationSystem Surface Material Proof Audit"
                Case "render-verification-element-coverage-closure" : Return "RenderVerificationSystem Element Coverage Closure Audit"
                Case "size-layout-runtime-verification" : Return "SizeLayoutSystem Runtime Verification Audit"
                Case "size-layout-element-closure" : Return "SizeLayoutSystem Element Closure Audit"
                Case "localization-runtime-ownership" : Return "LocalizationSystem Runtime Ownership Audit"
                Case "output-application-route" : Return "ApplicationSystem + OutputSystem Route Audit"
                Case "performance-diagnostics-orchestration" : Return "PerformanceSystem + DiagnosticsDashboardSystem Audit"
                Case "performance" : Return "PerformanceSystem"
                Case "render-verification" : Return "RenderVerificationSystem"
                Case "virtualization" : Return "VirtualizationSystem"
                Case "datagrid" : Return "DRAVOLIODataGrid"
                Case "floatruntime" : Return "FloatRuntime"
                Case "sdk-release-readiness" : Return "CertificationSystem"
                Case "commercial-gate" : Return "eng/ci"
                Case "sdk-harness" : Return "eng/tests"
                Case "showcase-pagehost-coverage" : Return "ZenleNorShowcase eng/tests"
                Case "showcase-business-controls" : Return "ZenleNorShowcase PageHost"
                Case "showcase-search-datagrid" : Return "DRAVOLIOSearchTextBox + DRAVOLIODataGrid public route"
                Case "showcase-surface-materials" : Return "VisualSurface public surface gateway route"
                Case "showcase-services" : Return "DRAVOLIOApplicationWindow.Services"
                Case "showcase-certification-refresh" : Return "CertificationSystem + Showcase coverage reports"
                Case "showcase-diagnostics-dashboard" : Return "DiagnosticsDashboardSystem host route"
                Case "showcase-layout-architecture" : Return "ApplicationSystem PageHost + DRAVOLIOApplicationLayoutPageBuilder"
                Case "showcase-workflow-foundations" : Return "ZenleNorShowcase public action/input/validation routes"
                Case "showcase-reportprint-foundation" : Return "ReportPrintSystem Friend foundation + Showcase capability decision"
                Case "showcase-pluginmodule-foundation" : Return "PluginModuleSystem Friend foundation + Showcase capability decision"
                Case "showcase-localization-rtl-host" : Return "LocalizationSystem host route"
                Case Else : Return entry.ClosureContractName
            End Select
        End Function

        ''' <summary>
        ''' Long plain-language explanation for the details label. Unknown keys fall back to
        ''' Summary, the same fallback as ResolveProofText, so such an entry shows the same text in
        ''' its row and in the details.
        ''' </summary>
        Private Shared Function ResolvePlainMeaning(entry As ZenleNorCertificationEntry) As String
            If entry Is Nothing Then Return "No details are available."

            Select Case entry.SystemKey
                Case "quality-orchestrator" : Return "Quality certification now flows through one internal orchestrator that aggregates lightweight gate results instead of relying only on static manifest declarations."
                Case "quality-asset-presence" : Return "The project tree must contain the scripts, docs, CI files, samples, packaging files, resources, and project-declared assets named by the official quality route."
                Case "architecture-validation" : Return "The registered architecture catalog must validate cleanly before certification trusts any higher-level ownership claims. This prevents Application, component, layout, and verification evidence from sitting on top of a broken registry."
                Case "dead-path-closure" : Return "The product source tree must not contain missing declared assets, duplicate project Includes, active DRAVOLIOSystem/Component/My Project VB files outside ZenleNor.vbproj, or root-level bin/obj outputs that behave like dead or parallel source paths."
                Case "component-coverage-map" : Return "Every registered DRAVOLIOComponentRegistry descriptor must be classified against direct render scenarios, family render scenarios, or explicit contract/system proof evidence, so no element remains invisible to Quality."
                Case "render-verification-coverage" : Return "Render Verification catalog targets, scenarios, capture-scene registrations, and component coverage entries must stay aligned so visual proof cannot drift from the actual component inventory."
                Case "render-verification-readiness" : Return "Render Verification targets and scenarios must have stable identity, deterministic file names, valid capture-scene ownership, safe dimensions, allowed DPI values, known themes, and an owned baseline store before any screenshot evidence is trusted."
                Case "surface-material-proof" : Return "Surface material proof must remain tied to the official runtime-surface visual consumer catalog, public gateway manifest, target catalog scenarios, and capture-scene registry instead of separate demo-only material screenshots."
                Case "render-verification-element-coverage-closure" : Return "The Render Verification dashboard must list every DRAVOLIOComponentRegistry descriptor using the existing component coverage map and target catalog. Direct and family rows resolve to catalog scenarios and capture scenes; contract/system rows remain explicit evidence rows instead of hidden elements."
                Case "size-layout-runtime-verification" : Return "Size/Layout verification now probes the live resolver/profile/DPI/size-contract path for normal, compact, tiny, and collapsed bounds, and it composes the existing responsive, bypass, weak-path, source-contract, migration, surface-boundary, and behavioral lockdown audits."
                Case "size-layout-element-closure" : Return "Every registered DRAVOLIOComponentRegistry descriptor must have responsive-consumption evidence, and every concrete registered DRAVOLIOControlBase element must expose intrinsic-size and Friend-only layout-participant contracts. This keeps element ownership in the existing registry and Size/Layout systems instead of a parallel element list."
                Case "localization-runtime-ownership" : Return "Localization now has one Friend-owned runtime resolver for product strings, one culture/direction source for RTL and mirrored layout facts, and one public host route through DRAVOLIOLocalizationRtl.AttachPage. Catalogs and translation lookup stay internal instead of becoming public or Showcase-owned."
                Case "output-application-route" : Return "Output now has a public DRAVOLIOApplication.Output product facade with governed request/result/capability catalog contracts, directory/file destinations, PNG visual capture, overwrite protection, and a product evidence bundle. Chart/Visualization, Report/Print, and Render Verification internals remain Friend-owned behind the Application route."
                Case "performance-diagnostics-orchestration" : Return "Performance and Diagnostics are now checked as one read-only evidence chain: budgets must be sane, snapshots must preserve layout/render refresh counters, the dashboard must not pretend missing owner facts are available, virtualization facts must bridge from PerformanceSystem, and release certification must remain complete."
                Case "performance" : Return "The platform has an evidence chain for performance pressure, budgets, remediation, and release readiness."
                Case "render-verification" : Return "The important screens and product states are covered by official render-verification evidence instead of manual screenshots."
                Case "virtualization" : Return "Large data surfaces are protected by the shared virtualization system, not by private control-specific engines."
                Case "datagrid" : Return "The commercial DataGrid runtime is closed across layout, columns, rows, selection, editing, summaries, pinned/wide columns, and virtualization consumption."
                Case "floatruntime" : Return "Floating UI surfaces are governed by one FloatRuntime route, so dialogs, popups, and overlays do not drift into separate ownership paths."
                Case "sdk-release-readiness" : Return "The public SDK contract is frozen and documented, while internal governance remains Friend-only."
                Case "commercial-gate" : Return "The main commercial gate has registrations that protect the certification chain from accidental regression."
                Case "sdk-harness" : Return "The runtime harness baseline remains stable, so certification is tied to executable SDK behavior."
                Case "showcase-pagehost-coverage" : Return "The external Showcase is no longer allowed to silently miss public ZenleNor control gateways or capability decisions."
                Case "showcase-business-controls" : Return "Chart Dashboard and PropertyGrid Inspector prove that business dashboards and inspector/editor scenarios are visible in the active Showcase."
                Case "showcase-search-datagrid" : Return "Advanced SearchBox behavior is demonstrated where it matters commercially: suggestions, recents, tokens, commit, and DataGrid binding in one scenario."
                Case "showcase-surface-materials" : Return "The Surface Materials page shows live broad-surface material switching through public gateways while keeping interactive controls and internals outside the material route."
                Case "showcase-services" : Return "The Services page demonstrates the public application-service facade instead of using native dialogs or service internals."
                Case "showcase-certification-refresh" : Return "The Certification Center now tells the user which visible Showcase areas correspond to the current ZenleNor product strengths."
                Case "showcase-diagnostics-dashboard" : Return "The Diagnostics Dashboard page is hosted through DRAVOLIODiagnosticsDashboard.AttachDashboard, so users can see performance, layout, virtualization, and baseline-awareness rows without Showcase owning telemetry."
                Case "showcase-layout-architecture" : Return "The Application Architecture page proves that ZenleNor owns PageHost navigation, Shell-aware page presets, semantic layout builders, and host-level surface boundaries while Showcase only declares public page intent."
                Case "showcase-workflow-foundations" : Return "The Workflow Foundations page explains Command / Action, Data Binding, and Form Validation capability boundaries while demonstrating only public-safe action groups, fields, validation visuals, and services."
                Case "showcase-reportprint-foundation" : Return "The Commercial Foundations page explains Report / Print as a certified Friend-owned foundation and deliberately avoids public print commands, PDF export, report designers, native print dialogs, and Showcase-owned report models."
                Case "showcase-pluginmodule-foundation" : Return "The Commercial Foundations page explains Plugin / Module as a certified Friend-owned foundation and deliberately avoids external plugin loading, module execution, demo-owned registries, wrappers, adapters, bridges, and parallel extension hosts."
                Case "showcase-localization-rtl-host" : Return "The Localization / RTL page is hosted through DRAVOLIOLocalizationRtl.AttachPage, so users can see cultures, direction, mirrored layout, formatting, localized strings, and expansion behavior without Showcase reading localization internals or mutating thread culture."
                Case Else : Return entry.Summary
            End Select
        End Function
    End Class
End Namespace
