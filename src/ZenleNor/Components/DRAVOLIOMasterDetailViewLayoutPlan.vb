' Turns a responsive layout profile into fixed pixel sizes, visibility flags and item limits for a
' master-detail view. Create starts from the given profile; without one it resolves a fallback
' from an empty context, an empty size and the default size. It multiplies design tokens by the
' profile's DPI times its chrome, gap or content scale, and picks flags and limits from the layout
' mode. It then hands everything to the private constructor, which clamps each value into a usable
' range, so a finished plan is immutable and holds no NaN, infinite or negative sizes. Within this
' class, Thresholds is used only for that fallback resolution.
Imports SkiaSharp
Imports ZenleNor.Layout

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOMasterDetailViewLayoutPlan
        ''' <summary>
        ''' Threshold values handed to the resolver whenever no profile is supplied, so every plan
        ''' built without a profile resolves against this same shared set.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            820.0F,
            520.0F,
            680.0F,
            380.0F,
            470.0F,
            280.0F,
            250.0F,
            180.0F)

        ''' <summary>
        ''' Only Create calls this, so every plan passes through its token scaling first. Each
        ''' argument is still re-checked here, which keeps the plan's invariants even if a caller
        ''' passes out-of-range numbers.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                       contentInsetPx As Single,
                       headerHeightPx As Single,
                       headerGapPx As Single,
                       footerHeightPx As Single,
                       footerGapPx As Single,
                       paneGapPx As Single,
                       panePaddingPx As Single,
                       paneRadiusPx As Single,
                       detailPaddingPx As Single,
                       detailGapPx As Single,
                       detailLineHeightPx As Single,
                       detailActionHeightPx As Single,
                       itemHeightPx As Single,
                       itemGapPx As Single,
                       itemPaddingPx As Single,
                       itemRadiusPx As Single,
                       badgeMinWidthPx As Single,
                       badgeMaxWidthPx As Single,
                       masterMinWidthPx As Single,
                       masterWidthRatio As Single,
                       masterMaxRatio As Single,
                       summaryWidthPx As Single,
                       maxVisibleItems As Integer,
                       maxDetailLines As Integer,
                       showHeader As Boolean,
                       showHeaderSummary As Boolean,
                       showFooter As Boolean,
                       showItemSubtitle As Boolean,
                       showBadges As Boolean,
                       showDetailEyebrow As Boolean,
                       showDetailSubtitle As Boolean,
                       showDetailActions As Boolean,
                       isStacked As Boolean)
            ' Repeats Create's fallback so the constructor still produces a valid profile when
            ' handed Nothing.
            Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Me.ResponsiveProfile = safeProfile
            Me.Mode = safeProfile.Mode
            ' A non-finite or non-positive DPI becomes 1, and anything below 0.64 is raised to it:
            ' 0.5 gives 0.64, 1.25 stays 1.25. This matches the 0.64 floor that Create applies to
            ' its scales.
            Me.Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))
            Me.ContentInsetPx = PositiveOrZero(contentInsetPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            Me.HeaderGapPx = PositiveOrZero(headerGapPx)
            Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
            Me.FooterGapPx = PositiveOrZero(footerGapPx)
            Me.PaneGapPx = PositiveOrZero(paneGapPx)
            Me.PanePaddingPx = PositiveOrZero(panePaddingPx)
            Me.PaneRadiusPx = PositiveOrZero(paneRadiusPx)
            Me.DetailPaddingPx = PositiveOrZero(detailPaddingPx)
            Me.DetailGapPx = PositiveOrZero(detailGapPx)
            ' Detail line height has a 10 px floor: 0, NaN or 6 all become 10, while 14.5 stays.
            Me.DetailLineHeightPx = Math.Max(10.0F, PositiveOrDefault(detailLineHeightPx, 10.0F))
            Me.DetailActionHeightPx = PositiveOrZero(detailActionHeightPx)
            ' Items are never shorter than 24 px, whatever scale produced the value.
            Me.ItemHeightPx = Math.Max(24.0F, PositiveOrDefault(itemHeightPx, 24.0F))
            Me.ItemGapPx = PositiveOrZero(itemGapPx)
            Me.ItemPaddingPx = PositiveOrZero(itemPaddingPx)
            Me.ItemRadiusPx = PositiveOrZero(itemRadiusPx)
            Me.BadgeMinWidthPx = PositiveOrZero(badgeMinWidthPx)
            ' The badge maximum is raised to the minimum when it is smaller, so the range stays
            ' ordered: min 40 with max 20 gives 40 for both.
            Me.BadgeMaxWidthPx = Math.Max(Me.BadgeMinWidthPx, PositiveOrZero(badgeMaxWidthPx))
            Me.MasterMinWidthPx = PositiveOrZero(masterMinWidthPx)
            ' Invalid ratios fall back to the token values; valid ones are clamped into [0.05, 1]
            ' by ClampRatio.
            Me.MasterWidthRatio = ClampRatio(masterWidthRatio, ZenleNor.Values.MasterDetailViewTokens.MasterWidthRatio)
            Me.MasterMaxRatio = ClampRatio(masterMaxRatio, ZenleNor.Values.MasterDetailViewTokens.MasterMaxRatio)
            Me.SummaryWidthPx = PositiveOrZero(summaryWidthPx)
            ' At least one item and one detail line are always allowed, even when a count of 0 or
            ' less arrives.
            Me.MaxVisibleItems = Math.Max(1, maxVisibleItems)
            Me.MaxDetailLines = Math.Max(1, maxDetailLines)
            Me.ShowHeader = showHeader
            Me.ShowHeaderSummary = showHeaderSummary
            Me.ShowFooter = showFooter
            Me.ShowItemSubtitle = showItemSubtitle
            Me.ShowBadges = showBadges
            Me.ShowDetailEyebrow = showDetailEyebrow
            Me.ShowDetailSubtitle = showDetailSubtitle
            Me.ShowDetailActions = showDetailActions
            Me.IsStacked = isStacked
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property ContentInsetPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property FooterGapPx As Single
        Friend ReadOnly Property PaneGapPx As Single
        Friend ReadOnly Property PanePaddingPx As Single
        Friend ReadOnly Property PaneRadiusPx As Single
        Friend ReadOnly Property DetailPaddingPx As Single
        Friend ReadOnly Property DetailGapPx As Single
        Friend ReadOnly Property DetailLineHeightPx As Single
        Friend ReadOnly Property DetailActionHeightPx As Single
        Friend ReadOnly Property ItemHeightPx As Single
        Friend ReadOnly Property ItemGapPx As Single
        Friend ReadOnly Property ItemPaddingPx As Single
        Friend ReadOnly Property ItemRadiusPx As Single
        Friend ReadOnly Property BadgeMinWidthPx As Single
        Friend ReadOnly Property BadgeMaxWidthPx As Single
        Friend ReadOnly Property MasterMinWidthPx As Single
        Friend ReadOnly Property MasterWidthRatio As Single
        Friend ReadOnly Property MasterMaxRatio As Single
        Friend ReadOnly Property SummaryWidthPx As Single
        Friend ReadOnly Property MaxVisibleItems As Integer
        Friend ReadOnly Property MaxDetailLines As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowHeaderSummary As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowItemSubtitle As Boolean
        Friend ReadOnly Property ShowBadges As Boolean
        Friend ReadOnly Property ShowDetailEyebrow As Boolean
        Friend ReadOnly Property ShowDetailSubtitle As Boolean
        Friend ReadOnly Property ShowDetailActions As Boolean
        Friend ReadOnly Property IsStacked As Boolean

        ''' <summary>
        ''' Each Dip token is multiplied by one of three scales. Sizes for hidden parts are set to
        ''' 0, so callers can add heights and gaps without checking the matching flags.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOMasterDetailViewLayoutPlan
            Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim dpi = safeProfile.DpiScale
            ' Each scale is the DPI times the profile's factor, floored at 0.64. DPI 1.25 with
            ' ChromeScale 0.8 gives 1.0, while DPI 1 with ChromeScale 0.5 gives 0.64.
            Dim chromeScale = Math.Max(0.64F, dpi * safeProfile.ChromeScale)
            Dim gapScale = Math.Max(0.64F, dpi * safeProfile.GapScale)
            Dim contentScale = Math.Max(0.64F, dpi * safeProfile.ContentScale)
            ' The header and its gap are dropped only in Collapsed. Only Full and Dense get the
            ' header summary, footer, badges, detail eyebrow and detail actions. Minimal and
            ' Collapsed lose item and detail subtitles, and Compact, Minimal and Collapsed stack
            ' the panes.
            Dim acceptsInput = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showHeaderSummary = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showFooter = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showItemSubtitle = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showItemBadges = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showDetailEyebrow = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showDetailSubtitle = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showDetailActions = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim isStacked = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed

            Dim maxVisibleItems As Integer
            Dim maxDetailLines As Integer
            ' Full takes the token limits, Dense caps them at 6 and Compact uses 4. Any other
            ' mode, including Minimal and Collapsed, uses 3; the constructor later raises every
            ' limit to at least 1.
            Select Case safeProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleItems = ZenleNor.Values.MasterDetailViewTokens.MaxVisibleItems
                    maxDetailLines = ZenleNor.Values.MasterDetailViewTokens.MaxDetailLines
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleItems = Math.Min(6, ZenleNor.Values.MasterDetailViewTokens.MaxVisibleItems)
                    maxDetailLines = Math.Min(6, ZenleNor.Values.MasterDetailViewTokens.MaxDetailLines)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleItems = 4
                    maxDetailLines = 4
                Case Else
                    maxVisibleItems = 3
                    maxDetailLines = 3
            End Select

            ' The header sizes follow acceptsInput, the footer sizes follow showFooter and the
            ' action height follows showDetailActions, each 0 when hidden. The item height uses
            ' the token only when subtitles show, else 48 dip, e.g. 48 × 0.64 = 30.72 px. Stacked
            ' modes force both master ratios to 1.0. The 12 dip gaps, 34 dip action height and 260
            ' dip summary width are fixed numbers here rather than tokens.
            Return New DRAVOLIOMasterDetailViewLayoutPlan(
                profile:=safeProfile,
                contentInsetPx:=ZenleNor.Values.MasterDetailViewTokens.PaddingDip * chromeScale,
                headerHeightPx:=If(acceptsInput, ZenleNor.Values.MasterDetailViewTokens.HeaderHeightDip * chromeScale, 0.0F),
                headerGapPx:=If(acceptsInput, 12.0F * gapScale, 0.0F),
                footerHeightPx:=If(showFooter, ZenleNor.Values.MasterDetailViewTokens.FooterHeightDip * chromeScale, 0.0F),
                footerGapPx:=If(showFooter, 12.0F * gapScale, 0.0F),
                paneGapPx:=ZenleNor.Values.MasterDetailViewTokens.PaneGapDip * gapScale,
                panePaddingPx:=ZenleNor.Values.MasterDetailViewTokens.PanePaddingDip * chromeScale,
                paneRadiusPx:=ZenleNor.Values.MasterDetailViewTokens.PaneRadiusDip * chromeScale,
                detailPaddingPx:=ZenleNor.Values.MasterDetailViewTokens.DetailPaddingDip * chromeScale,
                detailGapPx:=ZenleNor.Values.MasterDetailViewTokens.DetailGapDip * gapScale,
                detailLineHeightPx:=ZenleNor.Values.MasterDetailViewTokens.DetailLineHeightDip * contentScale,
                detailActionHeightPx:=If(showDetailActions, 34.0F * chromeScale, 0.0F),
                itemHeightPx:=(If(showItemSubtitle, ZenleNor.Values.MasterDetailViewTokens.ItemHeightDip, 48.0F)) * contentScale,
                itemGapPx:=ZenleNor.Values.MasterDetailViewTokens.ItemGapDip * gapScale,
                itemPaddingPx:=ZenleNor.Values.MasterDetailViewTokens.ItemPaddingDip * chromeScale,
                itemRadiusPx:=ZenleNor.Values.MasterDetailViewTokens.ItemRadiusDip * chromeScale,
                badgeMinWidthPx:=ZenleNor.Values.MasterDetailViewTokens.BadgeMinWidthDip * chromeScale,
                badgeMaxWidthPx:=ZenleNor.Values.MasterDetailViewTokens.BadgeMaxWidthDip * chromeScale,
                masterMinWidthPx:=ZenleNor.Values.MasterDetailViewTokens.MasterMinWidthDip * chromeScale,
                masterWidthRatio:=If(isStacked, 1.0F, ZenleNor.Values.MasterDetailViewTokens.MasterWidthRatio),
                masterMaxRatio:=If(isStacked, 1.0F, ZenleNor.Values.MasterDetailViewTokens.MasterMaxRatio),
                summaryWidthPx:=260.0F * chromeScale,
                maxVisibleItems:=maxVisibleItems,
                maxDetailLines:=maxDetailLines,
                showHeader:=acceptsInput,
                showHeaderSummary:=showHeaderSummary,
                showFooter:=showFooter,
                showItemSubtitle:=showItemSubtitle,
                showBadges:=showItemBadges,
                showDetailEyebrow:=showDetailEyebrow,
                showDetailSubtitle:=showDetailSubtitle,
                showDetailActions:=showDetailActions,
                isStacked:=isStacked
            )
        End Function

        ''' <summary>
        ''' Returns the fallback for NaN, infinity, zero or a negative; unlike PositiveOrZero, zero
        ''' counts as invalid here.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' Keeps zero, so the 0 size of a hidden part passes through unchanged; NaN, infinity and
        ''' negatives become 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' A non-finite or non-positive value gives the fallback. Anything else is clamped to
        ''' [0.05, 1]: 0.02 gives 0.05, 1.4 gives 1.0 and 0.3 stays 0.3.
        ''' </summary>
        Private Shared Function ClampRatio(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return Math.Min(1.0F, Math.Max(0.05F, value))
        End Function

    End Class
End Namespace
