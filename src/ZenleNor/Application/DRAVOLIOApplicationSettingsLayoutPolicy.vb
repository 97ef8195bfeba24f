Imports System.ComponentModel
Imports ZenleNor.Layout

Namespace ZenleNor.Application

    ' Centralized layout policy for the default Application Settings page.
    ' Controls still own their sizing intent; this policy only decides page-level
    ' spacing and default action intent in one place.
    Friend NotInheritable Class DRAVOLIOApplicationSettingsLayoutPolicy

        ''' <summary>
        ''' Shared members only; the policy keeps no per-page state.
        ''' </summary>
        Private Sub New()
        End Sub

        ' Configures the settings page builder from the settings option snapshot.
        ' The page builder remains generic, while this policy concentrates the
        ' settings-window-specific spacing and max-width decisions.
        Friend Shared Sub ConfigureSettingsPage(
            ByVal page As DRAVOLIOApplicationLayoutPageBuilder,
            ByVal options As DRAVOLIOApplicationSettingsPageOptions)
            ' A null page throws, but null options fall back to the defaults through Normalize.
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))
            Dim effectiveOptions As DRAVOLIOApplicationSettingsPageOptions = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
            page.Padding(ResolvePagePadding(effectiveOptions)).
                Spacing(DRAVOLIOLayoutSpacing.Small).
                MaxContentWidth(DRAVOLIOApplicationLayoutSizeTokens.SettingsPageMaxContentWidth)
        End Sub

        ' Returns the spacing between generic presentation sections rendered by
        ' the settings page. Tight spacing keeps page composition uniformly tight
        ' regardless of the current element size profile.
        Friend Shared Function SectionGap(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOLayoutSpacing
            ' Returns Tight for every options value, including Nothing.
            Return DRAVOLIOLayoutSpacing.Tight
        End Function

        ' Returns the spacing used between footer action buttons.
        ' The modern settings page uses compact gaps so Compact, Default,
        ' Comfortable, Large, and TouchFriendly keep the same three-button row.
        Friend Shared Function ActionGap(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOLayoutSpacing
            Return DRAVOLIOLayoutSpacing.Small
        End Function

        ' Returns the spacing between preview subtitle, preview text, and preview
        ' swatches. Keeping it local avoids control-level assumptions about the page.
        Friend Shared Function PreviewGap(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOLayoutSpacing
            Return DRAVOLIOLayoutSpacing.Tight
        End Function

        ' Compatibility helper for older call sites. Settings action sizing
        ' uses DefaultActionIntent so all element size profiles resolve consistently.
        <EditorBrowsable(EditorBrowsableState.Never)>
        <Obsolete("Application Settings now uses DefaultActionIntent so settings actions follow the unified element-size contract.")>
        Friend Shared Function CompactIntent() As DRAVOLIOSize
            ' Forwards to DefaultActionIntent, so old and new call sites always get the same size.
            Return DefaultActionIntent()
        End Function

        ' Returns the default action size intent for footer controls. When a
        ' caller supplies a custom DRAVOLIOControlSizing prototype, its DefaultSizeIntent
        ' remains visible at the call site and overrides this policy default.
        Friend Shared Function DefaultActionIntent() As DRAVOLIOSize
            Return DRAVOLIOSize.Default
        End Function

        ' Resolves the page padding used by the Settings page. The modern settings
        ' window keeps the business content away from the decorative window chrome:
        ' the logical title text is drawn in the centered bar above this safety
        ' inset, never behind the first content row. Large spacing remains the
        ' visual baseline so the header and footer action padding stay wide; only
        ' the topmost content starts lower when DRAVOLIOApplicationWindow reports a
        ' custom chrome height.
        Private Shared Function ResolvePagePadding(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOLayoutInset
            ' Only the top edge moves. For example, with a base top of 24 and a chrome inset of
            ' 40, the top padding becomes 64, while left, right and bottom stay at the base
            ' values.
            Dim basePadding As DRAVOLIOLayoutInset = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(DRAVOLIOLayoutSpacing.Large)
            ' An invalid chrome inset is treated as zero, so the top padding is never smaller than
            ' the Large base.
            Dim chromeTopInset As Single = SafeNonNegative(options.ChromeTopInsetLogical)
            Dim topPadding As Single = chromeTopInset + basePadding.Top
            Return New DRAVOLIOLayoutInset(basePadding.Left, topPadding, basePadding.Right, basePadding.Bottom)
        End Function

        ' Normalizes invalid inset input before it reaches DRAVOLIOLayoutInset.
        Private Shared Function SafeNonNegative(ByVal value As Single) As Single
            ' The IsNaN test is needed because "value < 0.0F" is False for NaN, which would
            ' otherwise pass through.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

    End Class

End Namespace
