' Builds the default Application settings page on one window and reports the outcome as an
' immutable result. CreateFor or the shared Show snapshots the options, and instance Show then
' rebuilds the page: it drops the sections from any earlier run, optionally clears the window, and
' creates the optional title, the optional subtitle and the sizing section. It then applies the
' layout through a LayoutPage callback that runs the layout policy before the presentation header
' and section. The composer owns the section instances until the next Show or Dispose, and once
' Dispose has run, Show throws.
Imports ZenleNor.Controls

Namespace ZenleNor.Application

    ' Immutable outcome of one settings-page Show call.
    Friend NotInheritable Class DRAVOLIOApplicationSettingsPageResult

        ''' <summary>
        ''' Never Nothing; a failed or control-less result carries an empty read-only list.
        ''' </summary>
        Private ReadOnly _controls As IReadOnlyList(Of DRAVOLIOControlBase)

        Private Sub New(
            ByVal resultStatus As DRAVOLIOApplicationSettingsPageResultStatus,
            ByVal resultControls As IReadOnlyList(Of DRAVOLIOControlBase),
            ByVal resultMessage As String)
            Me.Status = resultStatus
            ' New DRAVOLIOControlBase(-1) {} is a zero-length array, so callers can enumerate
            ' Controls without a null check.
            _controls = If(resultControls, Array.AsReadOnly(New DRAVOLIOControlBase(-1) {}))
            ' A Nothing message becomes an empty string, so Message is never Nothing.
            Me.Message = If(resultMessage, String.Empty)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOApplicationSettingsPageResultStatus
        Friend ReadOnly Property Message As String

        Friend ReadOnly Property Controls As IReadOnlyList(Of DRAVOLIOControlBase)
            Get
                Return _controls
            End Get
        End Property

        Friend ReadOnly Property Succeeded As Boolean
            Get
                Return Status = DRAVOLIOApplicationSettingsPageResultStatus.Shown
            End Get
        End Property

        ' Creates the immutable result returned after Show has appended the page
        ' through DRAVOLIOApplicationWindowControls.
        Friend Shared Function Shown(ByVal shownControls As IReadOnlyList(Of DRAVOLIOControlBase)) As DRAVOLIOApplicationSettingsPageResult
            Return New DRAVOLIOApplicationSettingsPageResult(DRAVOLIOApplicationSettingsPageResultStatus.Shown, shownControls, String.Empty)
        End Function

        ' Creates a diagnostic result for deterministic failure paths. The message
        ' is stable enough for headless tests and can be logged by callers.
        Friend Shared Function Failed(
            ByVal failureStatus As DRAVOLIOApplicationSettingsPageResultStatus,
            ByVal failureMessage As String) As DRAVOLIOApplicationSettingsPageResult
            ' The controls list is always empty here, whatever the page built before the failure.
            Return New DRAVOLIOApplicationSettingsPageResult(
                failureStatus,
                Array.AsReadOnly(New DRAVOLIOControlBase(-1) {}),
                failureMessage)
        End Function

    End Class

    ' Composition root for the default Application settings page. It creates the
    ' official label and section controls, delegates page-level layout to the
    ' official page builder, and appends controls through DRAVOLIOApplicationWindowControls.
    Friend NotInheritable Class DRAVOLIOApplicationSettingsPage
        Implements IDisposable

        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private ReadOnly _options As DRAVOLIOApplicationSettingsPageOptions
        ''' <summary>
        ''' Disposables created by the latest Show run; DisposeOwnedSections empties it at the start
        ''' of each run and on Dispose.
        ''' </summary>
        Private ReadOnly _ownedSections As New List(Of IDisposable)()
        ''' <summary>
        ''' Controls produced by the latest Show run, in header-then-section order; the result
        ''' returns a copy of it.
        ''' </summary>
        Private ReadOnly _ownedControls As New List(Of DRAVOLIOControlBase)()
        Private _disposed As Boolean

        Private Sub New(
            ByVal window As DRAVOLIOApplicationWindow,
            ByVal pageOptions As DRAVOLIOApplicationSettingsPageOptions)
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            _window = window
            ' Normalize clones the options, so later edits to the caller's object do not reach
            ' this page; Nothing yields the defaults.
            _options = DRAVOLIOApplicationSettingsPageOptions.Normalize(pageOptions)
        End Sub

        ' Creates a page composer bound to one Application window.
        Friend Shared Function CreateFor(
            ByVal window As DRAVOLIOApplicationWindow,
            Optional ByVal pageOptions As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPage
            Return New DRAVOLIOApplicationSettingsPage(window, pageOptions)
        End Function

        ' Convenience API for showing the default settings page on a window.
        ' The temporary page composer exists only for this call and releases
        ' owned section state before returning.
        Friend Shared Function Show(
            ByVal window As DRAVOLIOApplicationWindow,
            Optional ByVal pageOptions As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPageResult
            ' The composer is disposed as soon as Show returns, which disposes the sizing section
            ' instance. The returned controls survive because the result holds its own array copy.
            Using page As DRAVOLIOApplicationSettingsPage = CreateFor(window, pageOptions)
                Return page.Show()
            End Using
        End Function

        ' Returns the normalized page options used by this page composer.
        Friend ReadOnly Property Options As DRAVOLIOApplicationSettingsPageOptions
            Get
                ' Hands out a copy so callers cannot mutate the snapshot this page and its
                ' sections read.
                Return _options.Clone()
            End Get
        End Property

        ' Creates the current settings-page control tree and appends it to the
        ' owner window through DRAVOLIOApplicationWindowControls.
        ' It returns the controls appended by this run so Application-level hooks
        ' can adapt returned controls after materialization.
        Friend Function Show() As DRAVOLIOApplicationSettingsPageResult
            ThrowIfDisposed()
            ' A disposed window yields a WindowUnavailable result instead of an exception.
            If _window Is Nothing OrElse _window.IsDisposed Then
                Return DRAVOLIOApplicationSettingsPageResult.Failed(
                    DRAVOLIOApplicationSettingsPageResultStatus.WindowUnavailable,
                    "The owning DRAVOLIOApplicationWindow is unavailable.")
            End If

            ' Running Show again releases the previous run's sections first, so repeated calls do
            ' not accumulate section instances.
            DisposeOwnedSections()
            _ownedControls.Clear()

            ' When ClearExistingControls is False, the new controls are composed in addition to
            ' whatever the window already holds.
            If _options.ClearExistingControls Then _window.Controls.Clear()

            Dim titleLabel As DRAVOLIOTitle = CreateOptionalTitleLabel()
            Dim subtitleLabel As DRAVOLIOLabel = CreateOptionalSubtitleLabel()
            If titleLabel IsNot Nothing Then _ownedControls.Add(titleLabel)
            If subtitleLabel IsNot Nothing Then _ownedControls.Add(subtitleLabel)

            Dim sizingSection As DRAVOLIOSizingSettingsSectionInstance = Nothing
            If _options.IncludeSizingSection Then
                ' The section receives the same normalized options snapshot that the page uses.
                sizingSection = DRAVOLIOSizingSettingsSection.Create().CreateInstance(_window, _options)
                _ownedSections.Add(sizingSection)
                _ownedControls.AddRange(sizingSection.Controls)
            End If

            ' For example, a whitespace Title and Subtitle with IncludeSizingSection False reach
            ' this point with zero controls. Note that the window may already have been cleared
            ' above.
            If _ownedControls.Count = 0 Then
                Return DRAVOLIOApplicationSettingsPageResult.Failed(
                    DRAVOLIOApplicationSettingsPageResultStatus.NoSections,
                    "No Application settings sections were enabled.")
            End If

            ' Inside the callback the policy sets padding, spacing and max width first.
            ' BeginPreconfigured then continues on that same builder, so the header and section
            ' inherit those page settings. Either label passed to Header may be Nothing.
            Dim layoutApplied As Boolean = _window.Controls.LayoutPage(Sub(page)
                                                                           DRAVOLIOApplicationSettingsLayoutPolicy.ConfigureSettingsPage(page, _options)
                                                                           Dim presentation As ZenleNor.Presentation.DRAVOLIOPresentationPageBuilder = ZenleNor.Presentation.DRAVOLIOPresentationPage.BeginPreconfigured(page)
                                                                           presentation.Header(titleLabel, subtitleLabel)
                                                                           If Not sizingSection Is Nothing Then
                                                                               sizingSection.AddToPage(presentation)
                                                                           End If
                                                                       End Sub)
            ' When layout fails, the section instances are released at once and the result reports
            ' no controls.
            If Not layoutApplied Then
                DisposeOwnedSections()
                Return DRAVOLIOApplicationSettingsPageResult.Failed(
                    DRAVOLIOApplicationSettingsPageResultStatus.LayoutFailed,
                    "The Application settings page layout could not be applied.")
            End If
            ' ToArray snapshots the list, so a later Show or Dispose that clears _ownedControls
            ' leaves this result unchanged.
            Return DRAVOLIOApplicationSettingsPageResult.Shown(Array.AsReadOnly(_ownedControls.ToArray()))
        End Function

        Private Function CreateOptionalTitleLabel() As DRAVOLIOTitle
            ' A Nothing or all-whitespace Title trims to an empty string, so no title control is
            ' created.
            Dim titleText As String = If(_options.Title, String.Empty).Trim()
            If titleText.Length = 0 Then Return Nothing
            Return _window.Controls.CreateTitle(titleText, Nothing)
        End Function

        Private Function CreateOptionalSubtitleLabel() As DRAVOLIOLabel
            Dim subtitleText As String = If(_options.Subtitle, String.Empty).Trim()
            If subtitleText.Length = 0 Then Return Nothing
            ' The subtitle renders as secondary body text that wraps to at most three lines.
            Return _window.Controls.CreateLabel(subtitleText,
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.MaxLines = 3
                End Sub)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated Dispose calls do nothing after the first.
            If _disposed Then Return
            _disposed = True
            DisposeOwnedSections()
            _ownedControls.Clear()
        End Sub

        Private Sub DisposeOwnedSections()
            ' The loop walks a copy, and each Dispose call is isolated, so one section throwing
            ' does not stop the rest from being disposed.
            Dim sections As IDisposable() = _ownedSections.ToArray()
            For Each section As IDisposable In sections
                If section Is Nothing Then Continue For

                Try
                    section.Dispose()
                Catch silencedException As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(silencedException, Nothing, ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            Next

            ' The list is cleared even if some sections threw, so none of them is disposed twice.
            _ownedSections.Clear()
        End Sub

        Private Sub ThrowIfDisposed()
            ' Only Show calls this check; Options and Dispose still work after disposal.
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationSettingsPage))
        End Sub

    End Class

End Namespace
