' Builds the settings-page section where a user picks a size profile, holds it as pending, and
' then applies, cancels or resets it against the window's Sizing facade. The constructor creates
' labels, a segmented picker, buttons and optional preview controls through the window's control
' factory. It records them in a list and subscribes to Sizing.CurrentChanged. The pending kind is
' the section's working state. Picker changes, reset, apply, cancel and external profile changes
' all update it, and each path then resyncs the picker or the status label. AddToPage places the
' controls into a presentation builder, and Dispose removes the sizing subscription.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Composition
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Presentation

Namespace ZenleNor.Application
    ''' <summary>
    ''' Built-in setting section for selecting and applying DRAVOLIO size profiles.
    ''' It owns small control instances and wires them to <see cref="DRAVOLIOApplicationWindow.Sizing"/>.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizingSettingsSectionInstance
        Implements IDisposable

        ''' <summary>
        ''' A picker segment id is this prefix followed by the enum member name, for example
        ''' "size-profile:Large". TryParseProfileId reverses the mapping.
        ''' </summary>
        Private Const ProfileIdPrefix As String = "size-profile:"

        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private ReadOnly _options As DRAVOLIOApplicationSettingsPageOptions
        ''' <summary>
        ''' Holds the controls in creation order. Cancel, apply and the preview controls are added
        ''' only when their matching options are on.
        ''' </summary>
        Private ReadOnly _controls As List(Of DRAVOLIOControlBase)
        ''' <summary>
        ''' Kept in a field so Dispose removes the same delegate instance that the constructor
        ''' added.
        ''' </summary>
        Private ReadOnly _profileChangedHandler As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs)

        Private ReadOnly _sectionTitle As DRAVOLIOLabel
        Private ReadOnly _sectionSubtitle As DRAVOLIOLabel
        Private ReadOnly _profilePicker As DRAVOLIOSegmentedControl
        Private ReadOnly _statusLabel As DRAVOLIOLabel
        Private ReadOnly _resetButton As DRAVOLIOButton
        Private ReadOnly _cancelButton As DRAVOLIOButton
        Private ReadOnly _applyButton As DRAVOLIOButton

        Private ReadOnly _previewTitle As DRAVOLIOLabel
        Private ReadOnly _previewText As DRAVOLIOLabel
        Private ReadOnly _previewButton As DRAVOLIOButton
        Private ReadOnly _previewCheckBox As DRAVOLIOCheckBox
        Private ReadOnly _previewProgress As DRAVOLIOProgressBar

        ''' <summary>
        ''' The profile chosen in the picker but not yet applied. It equals Sizing.CurrentKind when
        ''' nothing is pending.
        ''' </summary>
        Private _pendingKind As DRAVOLIOSizeProfileKind
        ''' <summary>
        ''' True while this code sets the picker selection itself, so the resulting selection
        ''' callback does not write back into _pendingKind.
        ''' </summary>
        Private _updatingSelection As Boolean
        Private _disposed As Boolean

        Friend Sub New(window As DRAVOLIOApplicationWindow, options As DRAVOLIOApplicationSettingsPageOptions)
            _controls = New List(Of DRAVOLIOControlBase)
            _window = window
            _options = options
            ' Starts with no pending change: pending equals the live profile, and the picker is
            ' created with that profile already selected.
            _pendingKind = window.Sizing.CurrentKind

            ' SafeText trims the option text and falls back to the built-in caption when the
            ' option is Nothing or blank.
            _sectionTitle = window.Controls.CreateLabel(
                SafeText(_options.SizingSectionTitle, "Size profile"),
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Heading
                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                End Sub)

            _sectionSubtitle = window.Controls.CreateLabel(
                SafeText(_options.SizingSectionSubtitle, "Change the runtime DRAVOLIO size profile."),
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.MaxLines = 3
                End Sub)

            _profilePicker = window.Controls.CreateSegmentedControl(
                CreateProfileSegments(),
                Sub(control)
                    control.WithDefaultSize()
                    control.WithSelectedId(ToProfileId(_pendingKind))
                    control.OnSelectedIdChanged(AddressOf OnSelectedProfileIdChanged)
                End Sub)

            _statusLabel = window.Controls.CreateLabel(
                String.Empty,
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Caption
                    label.TextRole = DRAVOLIOLabelTextRole.Muted
                End Sub)

            ' Reset, cancel and apply buttons are always created. IncludeActionButtons only
            ' decides whether cancel and apply are listed and laid out.
            _resetButton = window.Controls.CreateButton(
                SafeText(_options.ResetButtonText, "Reset to Default"),
                Sub(button)
                    button.AsSubtle()
                    button.OnClick(AddressOf ResetToDefault)
                End Sub)

            _cancelButton = window.Controls.CreateButton(
                SafeText(_options.CancelButtonText, "Cancel"),
                Sub(button)
                    button.AsSubtle()
                    button.OnClick(AddressOf CancelPendingProfile)
                End Sub)

            _applyButton = window.Controls.CreateButton(
                SafeText(_options.ApplyButtonText, "Apply"),
                Sub(button)
                    button.AsPrimary()
                    button.OnClick(AddressOf ApplyPendingProfile)
                End Sub)

            _controls.Add(_sectionTitle)
            _controls.Add(_sectionSubtitle)
            _controls.Add(_profilePicker)
            _controls.Add(_statusLabel)
            _controls.Add(_resetButton)

            If _options.IncludeActionButtons Then
                _controls.Add(_cancelButton)
                _controls.Add(_applyButton)
            End If

            If _options.IncludePreviewControls Then
                ' The preview fields stay Nothing when IncludePreviewControls is off, and
                ' AddToPage checks for that before using them.
                _previewTitle = window.Controls.CreateLabel(
                    SafeText(_options.PreviewTitle, "Preview"),
                    Sub(label)
                        label.LabelVariant = DRAVOLIOLabelVariant.Heading
                        label.TextRole = DRAVOLIOLabelTextRole.Primary
                    End Sub)

                _previewText = window.Controls.CreateLabel(
                    SafeText(_options.PreviewText, "This preview is measured by DRAVOLIOSize and arranged by DRAVOLIOLayout."),
                    Sub(label)
                        label.LabelVariant = DRAVOLIOLabelVariant.Body
                        label.TextRole = DRAVOLIOLabelTextRole.Secondary
                        label.MultiLine = True
                        label.MaxLines = 3
                    End Sub)

                _previewButton = window.Controls.CreateButton("Preview button", Sub(button) button.AsPrimary())
                _previewCheckBox = window.Controls.CreateCheckBox("Preview checkbox", True, Nothing)
                _previewProgress = window.Controls.CreateProgressBar(Sub(progress) progress.WithPercent(64.0))

                _controls.Add(_previewTitle)
                _controls.Add(_previewText)
                _controls.Add(_previewButton)
                _controls.Add(_previewCheckBox)
                _controls.Add(_previewProgress)
            End If

            ' Pushes the pending kind into the picker under the _updatingSelection guard and fills
            ' the status label before the sizing event is subscribed.
            UpdateSelectionFromPending()
            UpdateStatusText()

            _profileChangedHandler = AddressOf RuntimeProfileChanged
            ' Subscribed last, so a runtime profile change can only reach the handler after every
            ' control exists.
            AddHandler window.Sizing.CurrentChanged, _profileChangedHandler
        End Sub

        Friend ReadOnly Property Controls As IReadOnlyList(Of DRAVOLIOControlBase)
            Get
                ' Returns a read-only wrapper over the list, so callers cannot add or remove
                ' controls.
                Return _controls.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Adds the intro, then a split whose narrative side is the status label and whose surfaces
        ''' are the picker and reset button, plus the preview controls when they exist. Cancel and
        ''' apply go into an end-aligned, equal-width action row only when IncludeActionButtons is
        ''' set.
        ''' </summary>
        Friend Sub AddToPage(presentation As DRAVOLIOPresentationPageBuilder)
            If presentation Is Nothing Then
                Throw New ArgumentNullException(NameOf(presentation))
            End If

            presentation.SectionIntro(_sectionTitle, _sectionSubtitle)

            Dim sizingSplit As DRAVOLIOApplicationSplitPaneLayoutBuilder = presentation.BeginNarrativeControlInspectionSplit(_statusLabel, Nothing, Nothing)
            sizingSplit.AddSurface(_profilePicker, DRAVOLIOSize.Default)
            sizingSplit.AddSurface(_resetButton, DRAVOLIOApplicationSettingsLayoutPolicy.DefaultActionIntent())

            ' Also checks the field, because the preview controls exist only if the option was on
            ' when the section was constructed.
            If _options.IncludePreviewControls AndAlso _previewTitle IsNot Nothing Then
                presentation.SectionIntro(_previewTitle, _previewText)
                sizingSplit.AddSurface(_previewButton, DRAVOLIOApplicationSettingsLayoutPolicy.DefaultActionIntent())
                sizingSplit.AddSurface(_previewCheckBox, DRAVOLIOSize.Default)
                sizingSplit.AddSurface(_previewProgress, DRAVOLIOSize.Default)
            End If

            If _options.IncludeActionButtons Then
                presentation.Actions(
                    Sub(actions)
                        actions _
                            .AlignEnd() _
                            .EqualItemWidth() _
                            .Gap(DRAVOLIOApplicationSettingsLayoutPolicy.ActionGap(_options)) _
                            .Add(_cancelButton, DRAVOLIOApplicationSettingsLayoutPolicy.DefaultActionIntent()) _
                            .Add(_applyButton, DRAVOLIOApplicationSettingsLayoutPolicy.DefaultActionIntent())
                    End Sub)
            End If
        End Sub

        ''' <summary>
        ''' Ignored after disposal and during programmatic picker updates. An id that does not parse
        ''' leaves the pending kind unchanged.
        ''' </summary>
        Private Sub OnSelectedProfileIdChanged(selectedId As String)
            Dim kind As DRAVOLIOSizeProfileKind
            If _disposed OrElse _updatingSelection Then
                Exit Sub
            End If

            If TryParseProfileId(selectedId, kind) Then
                _pendingKind = kind
                UpdateStatusText()
            End If
        End Sub

        Private Sub ResetToDefault()
            If _disposed Then
                Exit Sub
            End If

            ' Reset only moves the pending selection to Default; nothing is applied until Apply is
            ' pressed.
            _pendingKind = DRAVOLIOSizeProfileKind.Default
            UpdateSelectionFromPending()
            UpdateStatusText()
        End Sub

        Private Sub ApplyPendingProfile()
            If _disposed Then
                Exit Sub
            End If

            _window.Sizing.ApplyAndSave(_pendingKind)
            ' Pending is re-read from CurrentKind after ApplyAndSave, so the picker and status
            ' show whichever profile actually became current.
            _pendingKind = _window.Sizing.CurrentKind
            UpdateSelectionFromPending()
            UpdateStatusText()

            If _options.CloseAfterApply Then
                ' Closing is handed to the options' CloseRequested callback together with the
                ' reason.
                RequestClose(DRAVOLIOApplicationSettingsCloseReason.Applied)
            End If
        End Sub

        Private Sub CancelPendingProfile()
            If _disposed Then
                Exit Sub
            End If

            ' Cancel discards the local choice by setting pending back to the live profile.
            _pendingKind = _window.Sizing.CurrentKind
            UpdateSelectionFromPending()
            UpdateStatusText()

            If _options.CloseAfterCancel Then
                RequestClose(DRAVOLIOApplicationSettingsCloseReason.Cancel)
            End If
        End Sub

        ''' <summary>
        ''' Example: pending is Compact and the profile changes elsewhere from Default to Large.
        ''' OldKind Default is not Compact, so pending stays Compact and the status reads "Selected:
        ''' Compact ... Current: Large." Had pending been Default, it would follow to Large.
        ''' </summary>
        Private Sub RuntimeProfileChanged(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
            If _disposed Then
                Exit Sub
            End If

            ' If the runtime profile changed outside this section, align pending state
            ' only when the user did not already make a different local selection.
            Dim shouldAlignPending As Boolean = True
            If e IsNot Nothing Then
                shouldAlignPending = _pendingKind = e.OldKind
            Else
                ' Without event args there is no old kind. Since CurrentKind already holds the new
                ' value, alignment happens only when pending already equals it.
                shouldAlignPending = _pendingKind = _window.Sizing.CurrentKind
            End If

            If shouldAlignPending Then
                _pendingKind = _window.Sizing.CurrentKind
                UpdateSelectionFromPending()
            End If

            ' Refreshed in both branches, because the current-profile part of the text changes
            ' even when pending is kept.
            UpdateStatusText()
        End Sub

        Private Sub UpdateSelectionFromPending()
            If _profilePicker Is Nothing Then
                Exit Sub
            End If

            ' Finally clears the flag even if the picker throws, so later user selections are not
            ' ignored.
            _updatingSelection = True
            Try
                _profilePicker.WithSelectedId(ToProfileId(_pendingKind))
            Finally
                _updatingSelection = False
            End Try
        End Sub

        Private Sub UpdateStatusText()
            If _statusLabel Is Nothing Then
                Exit Sub
            End If

            Dim currentKind As DRAVOLIOSizeProfileKind = _window.Sizing.CurrentKind
            ' Two message forms: one for no pending change, and one showing the selected and
            ' current profiles with an Apply hint.
            If _pendingKind = currentKind Then
                _statusLabel.Text = "Current size profile: " & ToDisplayName(currentKind) & ". No pending changes."
            Else
                _statusLabel.Text = "Selected: " & ToDisplayName(_pendingKind) & ". Press Apply to save. Current: " & ToDisplayName(currentKind) & "."
            End If
        End Sub

        Private Sub RequestClose(reason As DRAVOLIOApplicationSettingsCloseReason)
            ' With no handler the close request is dropped. A handler exception is swallowed as
            ' diagnostic-only, so the apply or cancel path still completes.
            Dim handler As Action(Of DRAVOLIOApplicationSettingsCloseReason) = _options.CloseRequested
            If handler IsNot Nothing Then
                Try
                    handler(reason)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Five segments in a fixed order. The segment label is "Touch", while ToDisplayName uses
        ''' "Touch Friendly" in the status text.
        ''' </summary>
        Private Shared Function CreateProfileSegments() As IEnumerable(Of DRAVOLIOSegmentEntry)
            Return New DRAVOLIOSegmentEntry() {
                New DRAVOLIOSegmentEntry(ToProfileId(DRAVOLIOSizeProfileKind.Compact), "Compact", Nothing),
                New DRAVOLIOSegmentEntry(ToProfileId(DRAVOLIOSizeProfileKind.Default), "Default", Nothing),
                New DRAVOLIOSegmentEntry(ToProfileId(DRAVOLIOSizeProfileKind.Comfortable), "Comfortable", Nothing),
                New DRAVOLIOSegmentEntry(ToProfileId(DRAVOLIOSizeProfileKind.Large), "Large", Nothing),
                New DRAVOLIOSegmentEntry(ToProfileId(DRAVOLIOSizeProfileKind.TouchFriendly), "Touch", Nothing)
            }
        End Function

        Private Shared Function ToProfileId(kind As DRAVOLIOSizeProfileKind) As String
            Return ProfileIdPrefix & kind.ToString()
        End Function

        ''' <summary>
        ''' Accepts ids with or without the prefix, ignoring case and surrounding spaces. For
        ''' example, " SIZE-PROFILE:large " is trimmed, the prefix is stripped, and it parses to
        ''' Large. Nothing or blank input returns False with kind left at Default.
        ''' </summary>
        Private Shared Function TryParseProfileId(value As String, ByRef kind As DRAVOLIOSizeProfileKind) As Boolean
            kind = DRAVOLIOSizeProfileKind.Default

            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then
                Return False
            End If

            If text.StartsWith(ProfileIdPrefix, StringComparison.OrdinalIgnoreCase) Then
                text = text.Substring(ProfileIdPrefix.Length)
            End If

            Return [Enum].TryParse(text, True, kind)
        End Function

        ''' <summary>
        ''' Any kind not listed, including Default itself, is shown as "Default".
        ''' </summary>
        Private Shared Function ToDisplayName(kind As DRAVOLIOSizeProfileKind) As String
            Select Case kind
                Case DRAVOLIOSizeProfileKind.Compact
                    Return "Compact"
                Case DRAVOLIOSizeProfileKind.Comfortable
                    Return "Comfortable"
                Case DRAVOLIOSizeProfileKind.Large
                    Return "Large"
                Case DRAVOLIOSizeProfileKind.TouchFriendly
                    Return "Touch Friendly"
                Case Else
                    Return "Default"
            End Select
        End Function

        ''' <summary>
        ''' Nothing or whitespace-only input yields the fallback, or an empty string if the fallback
        ''' is Nothing. Any other input is returned trimmed.
        ''' </summary>
        Private Shared Function SafeText(value As String, fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then
                Return If(fallback, String.Empty)
            End If

            Return text
        End Function

        ''' <summary>
        ''' Only removes the sizing subscription; the listed controls are not disposed here.
        ''' Afterwards every handler in this class returns early on _disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Exit Sub
            End If

            _disposed = True
            RemoveHandler _window.Sizing.CurrentChanged, _profileChangedHandler
        End Sub
    End Class
End Namespace
