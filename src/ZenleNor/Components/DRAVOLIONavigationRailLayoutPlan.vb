' Turns a responsive layout profile into the pixel sizes and visibility flags that a navigation
' rail draws with. Create multiplies the NavigationRailTokens dip values by the profile's DPI
' scale times its chrome, gap or content factor. It also decides compact mode and which bands
' show, then passes everything to the private constructor. The constructor cleans each value, so a
' plan never holds a negative, NaN or infinite size. When no profile is given, a fallback is
' resolved from an empty logical size, the default size and the shared Thresholds.
Imports ZenleNor.Layout

Namespace ZenleNor.Components
''' <summary>
''' Resolves responsive NavigationRail metrics from the canonical DRAVOLIO layout spine.
''' </summary>
Friend NotInheritable Class DRAVOLIONavigationRailLayoutPlan


    ''' <summary>
    ''' Uses the common navigation-chrome width ladder tuned for rails.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
        New DRAVOLIOResponsiveLayoutThresholds(
            276.0!,
            560.0!,
            210.0!,
            420.0!,
            120.0!,
            260.0!,
            72.0!,
            150.0!)

#Region "State"

    ''' <summary>
    ''' This is the profile the plan was built from, with a null argument replaced by the fallback
    ''' profile.
    ''' </summary>
    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
    Friend ReadOnly Property Dpi As Single

    Friend ReadOnly Property PaddingPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property FooterHeightPx As Single
    Friend ReadOnly Property ItemHeightPx As Single
    Friend ReadOnly Property ItemGapPx As Single
    Friend ReadOnly Property ItemRadiusPx As Single
    Friend ReadOnly Property ItemPaddingPx As Single
    Friend ReadOnly Property GlyphBoxSizePx As Single
    Friend ReadOnly Property GlyphRadiusPx As Single
    Friend ReadOnly Property BadgeMinWidthPx As Single
    Friend ReadOnly Property BadgeHeightPx As Single
    Friend ReadOnly Property BadgeRadiusPx As Single
    Friend ReadOnly Property SelectedRailWidthPx As Single
    ''' <summary>
    ''' This is at least 1, even when zero or a negative count is passed in.
    ''' </summary>
    Friend ReadOnly Property MaxVisibleItems As Integer

    ''' <summary>
    ''' The constructor stores these flags as passed; only Create ties them to compact mode and the
    ''' profile Mode.
    ''' </summary>
    Friend ReadOnly Property ShowHeader As Boolean
    Friend ReadOnly Property ShowFooter As Boolean
    Friend ReadOnly Property ShowLabels As Boolean
    Friend ReadOnly Property ShowBadges As Boolean
    Friend ReadOnly Property ShowBoundaryText As Boolean

#End Region

#Region "Construction"

    Private Sub New(
        profile As DRAVOLIOResponsiveLayoutProfile,
        paddingPx As Single,
        headerHeightPx As Single,
        footerHeightPx As Single,
        itemHeightPx As Single,
        itemGapPx As Single,
        itemRadiusPx As Single,
        itemPaddingPx As Single,
        glyphBoxSizePx As Single,
        glyphRadiusPx As Single,
        badgeMinWidthPx As Single,
        badgeHeightPx As Single,
        badgeRadiusPx As Single,
        selectedRailWidthPx As Single,
        maxVisibleItems As Integer,
        showHeader As Boolean,
        showFooter As Boolean,
        showLabels As Boolean,
        showBadges As Boolean,
        showBoundaryText As Boolean)

        ' Create already passes a resolved profile, so this fallback only matters if a null
        ' profile reaches the constructor.
        Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))

        _ResponsiveProfile = resolvedProfile
        _Mode = resolvedProfile.Mode
        ' A zero, negative or non-finite DPI scale becomes 1.0 first, and the result is floored at
        ' 0.64. For example, 0 gives 1.0 and 0.5 gives 0.64.
        _Dpi = Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
        ' Optional sizes use PositiveOrZero, so a hidden header or footer passed as 0 stays 0, and
        ' invalid values collapse to 0 rather than to a default.
        _PaddingPx = PositiveOrZero(paddingPx)
        _HeaderHeightPx = PositiveOrZero(headerHeightPx)
        _FooterHeightPx = PositiveOrZero(footerHeightPx)
        ' Item height never drops below 28 px. A scaled height of 22.4 becomes 28, and 0 or NaN
        ' also falls back to 28.
        _ItemHeightPx = Math.Max(28.0F, PositiveOrDefault(itemHeightPx, 28.0F))
        _ItemGapPx = PositiveOrZero(itemGapPx)
        _ItemRadiusPx = PositiveOrZero(itemRadiusPx)
        _ItemPaddingPx = PositiveOrZero(itemPaddingPx)
        ' The glyph box follows the same rule as item height, with a 20 px floor.
        _GlyphBoxSizePx = Math.Max(20.0F, PositiveOrDefault(glyphBoxSizePx, 20.0F))
        _GlyphRadiusPx = PositiveOrZero(glyphRadiusPx)
        _BadgeMinWidthPx = PositiveOrZero(badgeMinWidthPx)
        _BadgeHeightPx = PositiveOrZero(badgeHeightPx)
        _BadgeRadiusPx = PositiveOrZero(badgeRadiusPx)
        _SelectedRailWidthPx = PositiveOrZero(selectedRailWidthPx)
        _MaxVisibleItems = Math.Max(1, maxVisibleItems)
        _ShowHeader = showHeader
        _ShowFooter = showFooter
        _ShowLabels = showLabels
        _ShowBadges = showBadges
        _ShowBoundaryText = showBoundaryText

    End Sub

    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile,
                                  isExplicitCompact As Boolean) As DRAVOLIONavigationRailLayoutPlan

        Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        ' Each scale is floored at 0.64, and each band scale multiplies DPI by the profile factor
        ' before flooring. For example, DPI 1.5 with ChromeScale 0.4 gives 0.6, which is raised to
        ' 0.64.
        Dim dpiScale = Math.Max(0.64F, resolvedProfile.DpiScale)
        Dim chromeScale = Math.Max(0.64F, dpiScale * resolvedProfile.ChromeScale)
        Dim gapScale = Math.Max(0.64F, dpiScale * resolvedProfile.GapScale)
        Dim contentScale = Math.Max(0.64F, dpiScale * resolvedProfile.ContentScale)

        ' Any one condition makes the rail compact: the caller forces it, the available width is
        ' at or below the compact width token, or the profile reports compact or smaller.
        Dim isCompact =
            isExplicitCompact OrElse
            resolvedProfile.AvailableSizeDip.Width <= ZenleNor.Values.NavigationRailTokens.CompactWidthDip OrElse
            resolvedProfile.IsCompactOrSmaller

        ' Outside compact, the header shows unless Mode is Collapsed, while the footer is stricter
        ' and needs Full or Dense mode.
        Dim headerVisible = Not isCompact AndAlso resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim footerVisible = Not isCompact AndAlso (resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense)

        ' Labels need at least 150 dip of available width and badges need 190 dip, so a
        ' non-compact rail 170 dip wide shows labels without badges. Boundary text needs a visible
        ' header in Full mode. Compact-or-smaller profiles cap visible items at 7 even when the
        ' token allows more.
        Return New DRAVOLIONavigationRailLayoutPlan(
            resolvedProfile,
            paddingPx:=ZenleNor.Values.NavigationRailTokens.PaddingDip * gapScale,
            headerHeightPx:=If(headerVisible, ZenleNor.Values.NavigationRailTokens.HeaderHeightDip * chromeScale, 0.0F),
            footerHeightPx:=If(footerVisible, ZenleNor.Values.NavigationRailTokens.FooterHeightDip * chromeScale, 0.0F),
            itemHeightPx:=ZenleNor.Values.NavigationRailTokens.ItemHeightDip * contentScale,
            itemGapPx:=ZenleNor.Values.NavigationRailTokens.ItemGapDip * gapScale,
            itemRadiusPx:=ZenleNor.Values.NavigationRailTokens.ItemRadiusDip * chromeScale,
            itemPaddingPx:=ZenleNor.Values.NavigationRailTokens.ItemPaddingDip * gapScale,
            glyphBoxSizePx:=ZenleNor.Values.NavigationRailTokens.GlyphBoxSizeDip * chromeScale,
            glyphRadiusPx:=ZenleNor.Values.NavigationRailTokens.GlyphRadiusDip * chromeScale,
            badgeMinWidthPx:=ZenleNor.Values.NavigationRailTokens.BadgeMinWidthDip * chromeScale,
            badgeHeightPx:=ZenleNor.Values.NavigationRailTokens.BadgeHeightDip * chromeScale,
            badgeRadiusPx:=ZenleNor.Values.NavigationRailTokens.BadgeRadiusDip * chromeScale,
            selectedRailWidthPx:=ZenleNor.Values.NavigationRailTokens.SelectedRailWidthDip * chromeScale,
            maxVisibleItems:=If(resolvedProfile.IsCompactOrSmaller, Math.Min(7, ZenleNor.Values.NavigationRailTokens.MaxVisibleItems), ZenleNor.Values.NavigationRailTokens.MaxVisibleItems),
            showHeader:=headerVisible,
            showFooter:=footerVisible,
            showLabels:=Not isCompact AndAlso resolvedProfile.AvailableSizeDip.Width >= 150.0F,
            showBadges:=Not isCompact AndAlso resolvedProfile.AvailableSizeDip.Width >= 190.0F,
            showBoundaryText:=headerVisible AndAlso resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full)

    End Function

    ''' <summary>
    ''' Sizes that must stay positive use this, so zero, negatives, NaN and both infinities all
    ''' yield the fallback.
    ''' </summary>
    Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
        Return value
    End Function

    ''' <summary>
    ''' Unlike PositiveOrDefault, zero is kept and every invalid value becomes 0.
    ''' </summary>
    Private Shared Function PositiveOrZero(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

#End Region

End Class
End Namespace
