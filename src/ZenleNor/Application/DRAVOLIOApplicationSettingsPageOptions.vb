Namespace ZenleNor.Application

    ' Declarative configuration surface for DRAVOLIOApplicationSettingsPage.
    ' The options describe the settings experience; the page materializes the
    ' controls through Window.Controls and lets the footer policy own actions.
    Friend NotInheritable Class DRAVOLIOApplicationSettingsPageOptions

        ''' <summary>
        ''' Every default comes from the property initializers, so a new instance is always the full
        ''' default configuration.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' The page trims Title and Subtitle and omits the label when the result is empty, so
        ''' Nothing or whitespace hides that header line.
        ''' </summary>
        Friend Property Title As String = "Application settings"
        Friend Property Subtitle As String = "Adjust ZenleNor runtime behavior from one official Application surface."
        Friend Property SizingSectionTitle As String = "Size profile"
        Friend Property SizingSectionSubtitle As String = "Change Compact, Default, Comfortable, Large, or Touch Friendly without manual bounds."
        Friend Property PreviewTitle As String = "Preview"
        Friend Property PreviewText As String = "This preview is measured by DRAVOLIOSize and arranged by DRAVOLIOLayout."
        Friend Property ApplyButtonText As String = "Apply"
        Friend Property CancelButtonText As String = "Cancel"
        Friend Property ResetButtonText As String = "Reset to Default"

        ' Selects whether the default settings page clears existing window
        ' controls before appending its sections. Headless tests can set this to
        ' False to verify additive composition without touching static sections.
        Friend Property ClearExistingControls As Boolean = True
        ''' <summary>
        ''' Section flags are copied into each snapshot and passed to sections along with the rest
        ''' of the options.
        ''' </summary>
        Friend Property IncludeSizingSection As Boolean = True
        Friend Property IncludePreviewControls As Boolean = True
        Friend Property IncludeActionButtons As Boolean = True

        ' Footer action close policy. DRAVOLIOApplicationSettingsPage owns this decision
        ' and DRAVOLIOApplicationSetup may override it only to pass its own option.
        Friend Property CloseAfterApply As Boolean = False
        Friend Property CloseAfterCancel As Boolean = False

        ' Close request published by page-owned footer actions. DRAVOLIOApplicationSetup
        ' supplies this observer when it uses the settings page as a step.
        Friend Property CloseRequested As Action(Of DRAVOLIOApplicationSettingsCloseReason)

        ' Logical safety inset for window chrome that sits above the page surface.
        ' SettingsPage consumes this value when resolving its stable page padding.
        Friend Property ChromeTopInsetLogical As Single

        ' Creates the default settings-page configuration used by DRAVOLIOApplicationWindow.
        Friend Shared Function CreateDefault() As DRAVOLIOApplicationSettingsPageOptions
            ' Returns a fresh instance on every call, so callers can edit it without affecting any
            ' other caller.
            Return New DRAVOLIOApplicationSettingsPageOptions()
        End Function

        ' Returns a shallow copy so nested settings sections can observe a stable
        ' snapshot even if the caller changes its original options object.
        Friend Function Clone() As DRAVOLIOApplicationSettingsPageOptions
            ' Any property added to this class must also be listed here, or Normalize silently
            ' resets it to its default. CloseRequested is shared, not copied, so both copies
            ' invoke the same delegate.
            Return New DRAVOLIOApplicationSettingsPageOptions() With {
                .Title = Title,
                .Subtitle = Subtitle,
                .SizingSectionTitle = SizingSectionTitle,
                .SizingSectionSubtitle = SizingSectionSubtitle,
                .PreviewTitle = PreviewTitle,
                .PreviewText = PreviewText,
                .ApplyButtonText = ApplyButtonText,
                .CancelButtonText = CancelButtonText,
                .ResetButtonText = ResetButtonText,
                .ClearExistingControls = ClearExistingControls,
                .IncludeSizingSection = IncludeSizingSection,
                .IncludePreviewControls = IncludePreviewControls,
                .IncludeActionButtons = IncludeActionButtons,
                .CloseAfterApply = CloseAfterApply,
                .CloseAfterCancel = CloseAfterCancel,
                .CloseRequested = CloseRequested,
                .ChromeTopInsetLogical = ChromeTopInsetLogical
            }
        End Function

        ' Normalizes nullable caller input into the concrete immutable-by-convention
        ' option object consumed by the page and its nested sections.
        Friend Shared Function Normalize(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOApplicationSettingsPageOptions
            ' A non-null input is always cloned, so edits the caller makes after this call never
            ' reach the page.
            If options Is Nothing Then Return New DRAVOLIOApplicationSettingsPageOptions()
            Return options.Clone()
        End Function

    End Class

End Namespace
