' Builds a page of DRAVOLIO controls that displays one localization snapshot: a culture picker,
' four list views for cultures, sample strings, format samples and expansion samples, and labels
' for status, preview and details. Either Build overload creates the controls, lays them out and
' runs one refresh. The refresh takes a new snapshot from DRAVOLIOLocalization.CreateSnapshot,
' refills every list and label from it and selects the first culture. The picker drives the
' preview and details text while a culture row drives only the details text, so whichever
' selection changed last decides what the details label shows. Failures are caught and shown as an
' unavailable state plus an error dialog, and Dispose unhooks the three event handlers.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports ZenleNor.Application
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Presentation

Namespace ZenleNor.Localization
''' <summary>
''' Product-readable culture and RTL readiness page.
'''
''' This ZenleNor-owned page shows supported cultures, direction and
''' mirroring facts, localized sample strings, culture-aware formatting, and
''' expansion pressure. The host only attaches the page; it does not read
''' catalogs, mutate thread culture, or create a translation engine.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationRtlPage
    Implements IDisposable

    ''' <summary>
    ''' Owner key passed with every error dialog. The standalone layout passes the same text, as a
    ''' literal, when it enables vertical scrolling.
    ''' </summary>
    Private Const DialogOwnerKey As String = "DRAVOLIO.LocalizationRtl.Page"

    Private _window As DRAVOLIOApplicationWindow
    Private _title As DRAVOLIOTitle
    Private _description As DRAVOLIOLabel
    Private _status As DRAVOLIOLabel
    Private _summary As DRAVOLIOLabel
    Private _culturePickerLabel As DRAVOLIOLabel
    Private _culturePicker As DRAVOLIOComboBox
    Private _cultureRows As DRAVOLIOListView
    Private _stringRows As DRAVOLIOListView
    Private _formatRows As DRAVOLIOListView
    Private _expansionRows As DRAVOLIOListView
    Private _preview As DRAVOLIOLabel
    Private _details As DRAVOLIOLabel
    Private _ownership As DRAVOLIOLabel
    Private _refresh As DRAVOLIOButton
    ''' <summary>
    ''' Replaced on each refresh. The picker, row and preview code all read from it, and the
    ''' picker's selected index is used directly as an index into its Cultures list.
    ''' </summary>
    Private _snapshot As DRAVOLIOLocalizationSnapshot
    ''' <summary>
    ''' Set by the first Dispose call, so later calls return at once.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Standalone build: it creates the title and lays out its own page in a vertically scrolling
    ''' workspace. The order matters:
    ''' controls must exist before layout places them, and before the refresh fills them.
    ''' </summary>
    Friend Sub Build(window As DRAVOLIOApplicationWindow)
        If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
        _window = window
        CreateControls(True)
        LayoutControls()
        RefreshLocalizationSafely(True)
    End Sub

    ''' <summary>
    ''' Embedded build. The host supplies the page builder, so no title is created and the
    ''' description is laid out full width instead of as a header. Controls are still created before
    ''' layout, and layout runs before the refresh.
    ''' </summary>
    Friend Sub Build(window As DRAVOLIOApplicationWindow, page As DRAVOLIOApplicationLayoutPageBuilder)
        If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
        If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))
        _window = window
        CreateControls(False)
        LayoutControls(page, False)
        RefreshLocalizationSafely(True)
    End Sub

    ''' <summary>
    ''' Creates every control with placeholder text that RefreshLocalization later replaces. The
    ''' title exists only when includeHeader is True, and LayoutControls checks for it. Dispose
    ''' removes exactly the three handlers attached here, so any new handler must be removed there
    ''' too.
    ''' </summary>
    Private Sub CreateControls(includeHeader As Boolean)
        If includeHeader Then
            _title = _window.Controls.AddTitle("ZenleNor Localization / RTL", Nothing)
            _title.WithDefaultSize()
        End If
        _description = _window.Controls.AddLabel(
            "Product-readable culture and RTL readiness: this ZenleNor-owned page shows supported cultures, direction and mirroring facts, localized sample strings, culture-aware formatting, and expansion pressure. The host only attaches the page; it does not read catalogs, mutate thread culture, or create a translation engine.",
            Sub(label)
                label.LabelVariant = DRAVOLIOLabelVariant.Body
                label.TextRole = DRAVOLIOLabelTextRole.Secondary
                label.MultiLine = True
                label.WordWrap = True
            End Sub)
        _description.WithDefaultSize()

        _status = _window.Controls.AddLabel(
            "Localization / RTL status: loading...",
            Sub(label)
                label.LabelVariant = DRAVOLIOLabelVariant.Heading
                label.TextRole = DRAVOLIOLabelTextRole.Primary
                label.MultiLine = True
                label.WordWrap = True
            End Sub)
        _status.WithDefaultSize()

        _summary = _window.Controls.AddLabel(
            "Loading localization facts...",
            Sub(label)
                label.LabelVariant = DRAVOLIOLabelVariant.Body
                label.TextRole = DRAVOLIOLabelTextRole.Primary
                label.MultiLine = True
                label.WordWrap = True
            End Sub)
        _summary.WithDefaultSize()

        _culturePickerLabel = _window.Controls.AddLabel(
            "Preview culture",
            Sub(label)
                label.LabelVariant = DRAVOLIOLabelVariant.Caption
                label.TextRole = DRAVOLIOLabelTextRole.Muted
            End Sub)
        _culturePickerLabel.WithDefaultSize()

        ' The picker starts with one placeholder item at index 0 until PopulateCulturePicker swaps
        ' in the real culture names.
        _culturePicker = _window.Controls.AddComboBox(New String() {"Loading cultures..."}, 0, Nothing)
        _culturePicker.WithSize(DRAVOLIOSize.Compact)
        AddHandler _culturePicker.SelectionChanged, AddressOf HandleCultureSelectionChanged

        _cultureRows = _window.Controls.AddListView(Nothing,
            Sub(view)
                view.WithDetailsView()
                view.StandaloneChrome()
                view.AddColumn("Culture", 120)
                view.AddColumn("Direction", 140)
                view.AddColumn("Layout flow", 150)
                view.AddColumn("Formatting facts", 460)
            End Sub)
        _cultureRows.WithDefaultSize()
        ' Selecting a row only rewrites the details label; the preview follows the picker instead.
        AddHandler _cultureRows.SelectedIndexChanged, AddressOf HandleCultureRowSelectionChanged

        _stringRows = _window.Controls.AddListView(Nothing,
            Sub(view)
                view.WithDetailsView()
                view.StandaloneChrome()
                view.AddColumn("String key", 230)
                view.AddColumn("English", 220)
                view.AddColumn("German", 240)
                view.AddColumn("Arabic", 240)
            End Sub)
        _stringRows.WithDefaultSize()

        _formatRows = _window.Controls.AddListView(Nothing,
            Sub(view)
                view.WithDetailsView()
                view.StandaloneChrome()
                view.AddColumn("Culture", 120)
                view.AddColumn("Number", 170)
                view.AddColumn("Currency", 170)
                view.AddColumn("Percent", 140)
                view.AddColumn("Date", 160)
            End Sub)
        _formatRows.WithDefaultSize()

        _expansionRows = _window.Controls.AddListView(Nothing,
            Sub(view)
                view.WithDetailsView()
                view.StandaloneChrome()
                view.AddColumn("Key", 230)
                view.AddColumn("Target", 110)
                view.AddColumn("Ratio", 100)
                view.AddColumn("Layout pressure", 360)
            End Sub)
        _expansionRows.WithDefaultSize()

        _preview = _window.Controls.AddLabel(
            "Select a culture to see direction, sample text, formatting, and expansion pressure.",
            Sub(label)
                label.LabelVariant = DRAVOLIOLabelVariant.Body
                label.TextRole = DRAVOLIOLabelTextRole.Primary
                label.MultiLine = True
                label.WordWrap = True
            End Sub)
        _preview.WithDefaultSize()

        _details = _window.Controls.AddLabel(
            "Select a culture row to see the product meaning of direction and mirrored layout facts.",
            Sub(label)
                label.LabelVariant = DRAVOLIOLabelVariant.Body
                label.TextRole = DRAVOLIOLabelTextRole.Secondary
                label.MultiLine = True
                label.WordWrap = True
            End Sub)
        _details.WithDefaultSize()

        _ownership = _window.Controls.AddLabel(
            "Boundary: LocalizationSystem owns the culture snapshot, string samples, format previews, expansion samples, and readiness proof. This page only displays those facts through DRAVOLIO controls and DRAVOLIO layout. Thread culture is never mutated. It does not mutate thread-culture state, mirror arbitrary host controls, or open a public translation API. No public translation API is opened.",
            Sub(label)
                label.LabelVariant = DRAVOLIOLabelVariant.Caption
                label.TextRole = DRAVOLIOLabelTextRole.Muted
                label.MultiLine = True
                label.WordWrap = True
            End Sub)
        _ownership.WithDefaultSize()

        _refresh = _window.Controls.AddButton("Refresh localization facts", Nothing).AsPrimary()
        _refresh.WithDefaultSize()
        AddHandler _refresh.Click, AddressOf HandleRefresh
    End Sub

    Private Sub LayoutControls()
        ' Standalone path. It wraps the shared layout in a vertically scrolling workspace page and
        ' passes True so the title header is included.
        _window.Controls.LayoutApplicationSurface(Sub(surface) surface.Workspace(Sub(page) LayoutControls(page.EnableVerticalScrollInternal("DRAVOLIO.LocalizationRtl.Page"), True)))
    End Sub

    ''' <summary>
    ''' Shared by both builds. The header form is used only when includeHeader is set and a title
    ''' was created. Otherwise the description stands alone at full width.
    ''' </summary>
    Private Sub LayoutControls(page As DRAVOLIOApplicationLayoutPageBuilder, includeHeader As Boolean)
        If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))
        Dim presentation = DRAVOLIOPresentationPage.Begin(page, DRAVOLIOApplicationPageLayoutKind.Dashboard, _window.Shell)
        If includeHeader AndAlso _title IsNot Nothing Then
            presentation.Header(_title, _description)
        Else
            presentation.FullWidth(_description, DRAVOLIOSize.FillWidth)
        End If
        presentation.SectionIntro(_status, _summary)
        ' The picker and its caption go through the page builder's filter bar rather than the
        ' presentation wrapper. They are start-aligned and sized to their content at compact
        ' width.
        page.FilterBar(Sub(filters)
                           filters.AlignStart().HugContent().Field(_culturePickerLabel, _culturePicker, DRAVOLIOSize.Compact)
                       End Sub)
        presentation.FullWidth(_preview, DRAVOLIOSize.FillWidth)
        presentation.DataGridSurface(_cultureRows)
        presentation.DataGridSurface(_stringRows)
        presentation.DataGridSurface(_formatRows)
        presentation.DataGridSurface(_expansionRows)
        presentation.FullWidth(_details, DRAVOLIOSize.FillWidth)
        presentation.FullWidth(_ownership, DRAVOLIOSize.HugContent)
        presentation.Actions(Sub(actions)
                                 actions.Gap(DRAVOLIOLayoutSpacing.Medium).AlignCenter()
                                 actions.Add(_refresh, DRAVOLIOSize.Default)
                             End Sub)
    End Sub

    ''' <summary>
    ''' The Refresh button always reports a failure with a dialog as well as with the unavailable
    ''' state.
    ''' </summary>
    Private Sub HandleRefresh(sender As Object, e As EventArgs)
        RefreshLocalizationSafely(True)
    End Sub

    ''' <summary>
    ''' Exceptions are caught here, so a failure while rendering the preview becomes an error dialog
    ''' rather than escaping from the picker's event.
    ''' </summary>
    Private Sub HandleCultureSelectionChanged(sender As Object, e As EventArgs)
        Try
            UpdatePreviewFromPicker()
        Catch ex As Exception
            ShowPageError("The selected localization culture could not be displayed.", ex)
        End Try
    End Sub

    Private Sub HandleCultureRowSelectionChanged(sender As Object, e As EventArgs)
        Try
            UpdateDetailsFromSelection()
        Catch ex As Exception
            ShowPageError("The selected localization row could not be displayed.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' On any exception the labels switch to the unavailable state with the exception message
    ''' appended. The dialog is shown in addition only when showDialogOnFailure is set, and both
    ''' builds and the Refresh button pass True.
    ''' </summary>
    Private Sub RefreshLocalizationSafely(showDialogOnFailure As Boolean)
        Try
            RefreshLocalization()
        Catch ex As Exception
            SetUnavailableState("The localization page could not be refreshed.", ex)
            If showDialogOnFailure Then
                ShowPageError("The localization page could not be refreshed.", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Order matters. The snapshot must be taken before anything is populated. The picker is
    ''' refilled and reset to index 0 before the preview reads its index. The preview comes last so
    ''' it describes the new snapshot. An exception at any step skips the remaining steps, and lists
    ''' refilled before it keep their new rows.
    ''' </summary>
    Private Sub RefreshLocalization()
        _snapshot = DRAVOLIOLocalization.CreateSnapshot()
        PopulateCulturePicker()
        PopulateCultureRows()
        PopulateStringRows()
        PopulateFormatRows()
        PopulateExpansionRows()
        UpdateSummary()
        SelectFirstCultureIfNeeded()
        UpdatePreviewFromPicker()
    End Sub

    ''' <summary>
    ''' Each entry reads as the culture name, a dash and the display name, for example "de-DE — "
    ''' followed by that culture's DisplayName. Null entries are skipped. An empty or missing
    ''' snapshot leaves a single "No culture facts" item, so index 0 always exists for the reset
    ''' below.
    ''' </summary>
    Private Sub PopulateCulturePicker()
        If _culturePicker Is Nothing Then Return
        Dim cultures = New List(Of String)()
        If _snapshot IsNot Nothing Then
            For Each culture In _snapshot.Cultures
                If culture IsNot Nothing Then cultures.Add(culture.CultureName & " — " & culture.DisplayName)
            Next
        End If
        If cultures.Count = 0 Then cultures.Add("No culture facts")
        _culturePicker.SetItems(cultures)
        _culturePicker.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The list is cleared first so a refresh never appends to old rows; a missing snapshot leaves
    ''' it empty.
    ''' </summary>
    Private Sub PopulateCultureRows()
        If _cultureRows Is Nothing Then Return
        _cultureRows.ClearItems()
        If _snapshot Is Nothing Then Return
        For Each culture In _snapshot.Cultures
            If culture Is Nothing Then Continue For
            ' The last column joins the native name, decimal separator and short date pattern. A
            ' culture with separator "," and pattern P shows "<native name> | decimal , | date P".
            Dim item = DRAVOLIOListViewItem.Create(culture.CultureName).WithSubItems(New String() {
                ResolveDirectionText(culture),
                ResolveLayoutFlowText(culture),
                culture.NativeName & " | decimal " & culture.DecimalSeparator & " | date " & culture.ShortDatePattern})
            ' The entry itself is stored on the row, so UpdateDetailsFromSelection can read it
            ' back from the selected item without mapping indexes.
            item.Tag = culture
            _cultureRows.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Adds one row per sample string, with its English, German and Arabic texts in fixed columns
    ''' whatever cultures the snapshot lists.
    ''' </summary>
    Private Sub PopulateStringRows()
        If _stringRows Is Nothing Then Return
        _stringRows.ClearItems()
        If _snapshot Is Nothing Then Return
        For Each localized In _snapshot.LocalizedStrings
            If localized Is Nothing Then Continue For
            _stringRows.Add(DRAVOLIOListViewItem.Create(localized.Key).WithSubItems(New String() {localized.EnglishText, localized.GermanText, localized.ArabicText}))
        Next
    End Sub

    ''' <summary>
    ''' Adds one row per format sample and shows its four preview strings as the snapshot supplies
    ''' them, without reformatting them here.
    ''' </summary>
    Private Sub PopulateFormatRows()
        If _formatRows Is Nothing Then Return
        _formatRows.ClearItems()
        If _snapshot Is Nothing Then Return
        For Each sample In _snapshot.FormatSamples
            If sample Is Nothing Then Continue For
            _formatRows.Add(DRAVOLIOListViewItem.Create(sample.CultureName).WithSubItems(New String() {
                sample.NumberSample,
                sample.CurrencySample,
                sample.PercentSample,
                sample.DateSample}))
        Next
    End Sub

    Private Sub PopulateExpansionRows()
        If _expansionRows Is Nothing Then Return
        _expansionRows.ClearItems()
        If _snapshot Is Nothing Then Return
        For Each sample In _snapshot.ExpansionSamples
            If sample Is Nothing Then Continue For
            ' RequiresFlexibleLayout alone chooses the pressure text; the ratio itself is not
            ' compared here.
            Dim pressure = If(sample.RequiresFlexibleLayout, "Flexible layout required", "Within compact text pressure")
            _expansionRows.Add(DRAVOLIOListViewItem.Create(sample.Key).WithSubItems(New String() {
                sample.TargetCultureName,
                sample.ExpansionRatio.ToString("0.00", CultureInfo.InvariantCulture) & "×",
                pressure}))
        Next
    End Sub

    ''' <summary>
    ''' Assumes the status and summary labels exist, which both builds ensure by creating controls
    ''' first. Counts use the invariant culture, so 3 cultures, 5 strings, 3 formats, 2 expansion
    ''' samples and a right-to-left, mirrored culture read "Cultures: 3 | Strings: 5 | Formats: 3 |
    ''' Expansion samples: 2 | RTL: Yes | Mirrored layout: Yes".
    ''' </summary>
    Private Sub UpdateSummary()
        If _snapshot Is Nothing Then
            SetUnavailableState("No localization snapshot is available.", Nothing)
            Return
        End If
        Dim status = If(_snapshot.ReadyForProductLayer, "product-layer ready", "partial facts available")
        _status.Text = "Localization / RTL status: " & status
        _summary.Text = "Cultures: " & _snapshot.CultureCount.ToString(CultureInfo.InvariantCulture) &
            " | Strings: " & _snapshot.LocalizedStringCount.ToString(CultureInfo.InvariantCulture) &
            " | Formats: " & _snapshot.FormatSampleCount.ToString(CultureInfo.InvariantCulture) &
            " | Expansion samples: " & _snapshot.ExpansionSampleCount.ToString(CultureInfo.InvariantCulture) &
            " | RTL: " & ResolveBool(_snapshot.HasRightToLeftCulture) &
            " | Mirrored layout: " & ResolveBool(_snapshot.HasMirroredLayoutCulture)
    End Sub

    ''' <summary>
    ''' Runs on every refresh and moves the row selection back to the first culture whenever the
    ''' snapshot has any. With no cultures, the current selection is left as it is.
    ''' </summary>
    Private Sub SelectFirstCultureIfNeeded()
        If _cultureRows IsNot Nothing AndAlso _snapshot IsNot Nothing AndAlso _snapshot.CultureCount > 0 Then
            _cultureRows.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Builds a three-line preview for the picked culture: its direction and layout flow, the first
    ''' sample string resolved for that culture, and its format sample looked up by name. It also
    ''' overwrites the details label, so choosing a picker entry replaces details set from a culture
    ''' row.
    ''' </summary>
    Private Sub UpdatePreviewFromPicker()
        Dim culture = ResolveSelectedCulture()
        If culture Is Nothing Then
            If _preview IsNot Nothing Then _preview.Text = "No selected culture is available."
            Return
        End If
        ' Only the first localized string is previewed; with no strings that line is empty.
        Dim localized = ResolveFirstString()
        Dim format = ResolveFormat(culture.CultureName)
        Dim localizedText = ResolveLocalizedText(localized, culture.CultureName)
        Dim formatText = If(format Is Nothing, "No format preview available.",
            "Number " & format.NumberSample & " | Currency " & format.CurrencySample &
            " | Percent " & format.PercentSample & " | Date " & format.DateSample)
        If _preview IsNot Nothing Then
            _preview.Text = culture.CultureName & " preview — " & ResolveDirectionText(culture) & ", " & ResolveLayoutFlowText(culture) & Environment.NewLine &
                localizedText & Environment.NewLine & formatText
        End If
        If _details IsNot Nothing Then _details.Text = BuildCultureDetails(culture)
    End Sub

    Private Sub UpdateDetailsFromSelection()
        If _cultureRows Is Nothing Then Return
        Dim item = _cultureRows.SelectedItem
        Dim culture = TryCast(If(item Is Nothing, Nothing, item.Tag), DRAVOLIOLocalizationCultureEntry)
        If culture IsNot Nothing AndAlso _details IsNot Nothing Then
            _details.Text = BuildCultureDetails(culture)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no snapshot or no culture. A picker index of -1, or one past
    ''' the last culture, falls back to 0: with 3 cultures, an index of 5 shows the first culture.
    ''' </summary>
    Private Function ResolveSelectedCulture() As DRAVOLIOLocalizationCultureEntry
        If _snapshot Is Nothing OrElse _snapshot.CultureCount = 0 Then Return Nothing
        Dim index = If(_culturePicker Is Nothing, 0, _culturePicker.SelectedIndex)
        If index < 0 OrElse index >= _snapshot.CultureCount Then index = 0
        Return _snapshot.Cultures(index)
    End Function

    Private Function ResolveFirstString() As DRAVOLIOLocalizationStringEntry
        If _snapshot Is Nothing OrElse _snapshot.LocalizedStringCount = 0 Then Return Nothing
        Return _snapshot.LocalizedStrings(0)
    End Function

    ''' <summary>
    ''' Matches the name ignoring case. If several samples share a culture name, the first one wins.
    ''' No match yields Nothing, which the preview shows as no format preview available.
    ''' </summary>
    Private Function ResolveFormat(cultureName As String) As DRAVOLIOLocalizationFormatSample
        If _snapshot Is Nothing Then Return Nothing
        For Each sample In _snapshot.FormatSamples
            If sample IsNot Nothing AndAlso String.Equals(sample.CultureName, cultureName, StringComparison.OrdinalIgnoreCase) Then
                Return sample
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the entry's key, the culture name and the entry's English text to
    ''' DRAVOLIOLocalization.ResolveText. A missing entry gives an empty string instead.
    ''' </summary>
    Private Shared Function ResolveLocalizedText(entry As DRAVOLIOLocalizationStringEntry, cultureName As String) As String
        If entry Is Nothing Then Return String.Empty
        Return DRAVOLIOLocalization.ResolveText(entry.Key, cultureName, entry.EnglishText)
    End Function

    ''' <summary>
    ''' Joins the display name, direction and layout flow: a right-to-left mirrored culture yields
    ''' "&lt;display name&gt; uses Right-to-left text and Mirrored." followed by the fixed product
    ''' sentence.
    ''' </summary>
    Private Shared Function BuildCultureDetails(culture As DRAVOLIOLocalizationCultureEntry) As String
        If culture Is Nothing Then Return "No selected culture details are available."
        Return culture.DisplayName & " uses " & ResolveDirectionText(culture) & " text and " & ResolveLayoutFlowText(culture) &
            ". ZenleNor exposes this as product-layer facts so consumers can prepare mirrored layout and expansion-safe pages through their own official layer."
    End Function

    ''' <summary>
    ''' Direction and layout flow come from two separate properties, so each text reflects its own
    ''' fact. A missing entry shows "Unknown".
    ''' </summary>
    Private Shared Function ResolveDirectionText(culture As DRAVOLIOLocalizationCultureEntry) As String
        If culture Is Nothing Then Return "Unknown"
        Return If(culture.IsRightToLeft, "Right-to-left", "Left-to-right")
    End Function

    Private Shared Function ResolveLayoutFlowText(culture As DRAVOLIOLocalizationCultureEntry) As String
        If culture Is Nothing Then Return "Unknown"
        Return If(culture.UsesMirroredLayout, "Mirrored", "Standard")
    End Function

    Private Shared Function ResolveBool(value As Boolean) As String
        Return If(value, "Yes", "No")
    End Function

    ''' <summary>
    ''' Only the four labels change; the picker and list views keep whatever a failed refresh had
    ''' already filled. The summary becomes the message, then a space and the exception message, or
    ''' just the message when ex is Nothing, as when UpdateSummary calls it.
    ''' </summary>
    Private Sub SetUnavailableState(message As String, ex As Exception)
        If _status IsNot Nothing Then _status.Text = "Localization / RTL status: unavailable"
        If _summary IsNot Nothing Then _summary.Text = message & If(ex Is Nothing, String.Empty, " " & ex.Message)
        If _preview IsNot Nothing Then _preview.Text = "The host called DRAVOLIOLocalizationRtl.AttachPage only; ZenleNor kept localization facts unavailable for this display."
        If _details IsNot Nothing Then _details.Text = "No localization details are available."
    End Sub

    ''' <summary>
    ''' Shows an error dialog under DialogOwnerKey only while the window is live and has services.
    ''' Any exception from the dialog is swallowed, so reporting an error never throws out of an
    ''' event handler.
    ''' </summary>
    Private Sub ShowPageError(message As String, ex As Exception)
        Try
            If _window IsNot Nothing AndAlso Not _window.IsDisposed AndAlso _window.Services IsNot Nothing Then
                _window.Services.Dialogs.Error(
                    message,
                    "ZenleNor Localization / RTL",
                    If(ex Is Nothing, String.Empty, ex.Message),
                    DialogOwnerKey,
                    Nothing)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The _disposed flag makes repeat calls do nothing. It unhooks the same three handlers
    ''' CreateControls attached and drops the snapshot and window, which turns ShowPageError into a
    ''' no-op afterwards. It does not remove or dispose the controls. Being Private, it is reachable
    ''' only through IDisposable.
    ''' </summary>
    Private Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        If _culturePicker IsNot Nothing Then
            RemoveHandler _culturePicker.SelectionChanged, AddressOf HandleCultureSelectionChanged
        End If
        If _cultureRows IsNot Nothing Then
            RemoveHandler _cultureRows.SelectedIndexChanged, AddressOf HandleCultureRowSelectionChanged
        End If
        If _refresh IsNot Nothing Then
            RemoveHandler _refresh.Click, AddressOf HandleRefresh
        End If
        _snapshot = Nothing
        _window = Nothing
    End Sub
End Class
End Namespace
