' Turns a responsive layout profile into the DIP sizes and pixel metrics of an applied-filters
' bar. Create from a theme context, or CreateForMeasure from a size context, resolves a profile
' and passes it to Create(profile). Create(profile) caps the scales in Collapsed mode, then the
' private constructor sanitizes DPI and scales. The constructor then derives each metric from
' AppliedFiltersBarTokens or a literal DIP base, times DPI and one of the chrome, content or gap
' scales, with a floor. Row count and visibility flags follow from the profile mode alone.
Option Strict On
Option Explicit On

Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOAppliedFiltersBarLayoutPlan

    ''' <summary>
    ''' All entry points pass these thresholds to the resolver. The fallbacks 720 and 196 in
    ''' CreateForMeasure equal the first two arguments.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        720.0F,
        196.0F,
        520.0F,
        150.0F,
        360.0F,
        112.0F,
        180.0F,
        54.0F)

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property MetricDpi As Single
    Friend ReadOnly Property PaddingDip As Single
    Friend ReadOnly Property PreferredWidthDip As Single
    Friend ReadOnly Property PreferredHeightDip As Single
    Friend ReadOnly Property MinWidthDip As Single
    Friend ReadOnly Property MinHeightDip As Single
    Friend ReadOnly Property MaxWidthDip As Single
    Friend ReadOnly Property PaddingPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property FooterHeightPx As Single
    Friend ReadOnly Property HeaderGapPx As Single
    Friend ReadOnly Property FooterGapPx As Single
    Friend ReadOnly Property ChipHeightPx As Single
    Friend ReadOnly Property ChipGapPx As Single
    Friend ReadOnly Property ChipRadiusPx As Single
    Friend ReadOnly Property ChipCloseBoxPx As Single
    Friend ReadOnly Property ChipCloseGapPx As Single
    Friend ReadOnly Property ChipTextInsetPx As Single
    Friend ReadOnly Property SavedViewPillWidthPx As Single
    Friend ReadOnly Property SavedViewPillHeightPx As Single
    Friend ReadOnly Property SavedViewTextInsetPx As Single
    Friend ReadOnly Property ClearAllWidthPx As Single
    Friend ReadOnly Property ClearAllTextInsetPx As Single
    Friend ReadOnly Property HeaderPillGapPx As Single
    Friend ReadOnly Property CloseGlyphPadPx As Single
    Friend ReadOnly Property CloseGlyphStrokePx As Single
    Friend ReadOnly Property MaxVisibleRows As Integer
    Friend ReadOnly Property HideFooter As Boolean
    Friend ReadOnly Property HideSavedViewPill As Boolean

    ''' <summary>
    ''' Repeats the null-profile fallback of Create(profile), so a missing profile still yields a
    ''' default plan.
    ''' </summary>
    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, chromeScale As Single, contentScale As Single, gapScale As Single)
        Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile =
            If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))
        ' A DPI scale that is NaN, infinite, zero or negative becomes 1, so no pixel metric can
        ' turn NaN or negative through DPI.
        Dim safeDpi As Single = SanitizeScale(resolvedProfile.DpiScale, 1.0F)
        ' The scales are sanitized to 1 first, then clamped. For example, a chromeScale of 0
        ' becomes 1.0 and a chromeScale of 2.0 becomes 1.28.
        Dim safeChromeScale As Single = ClampScale(chromeScale, 0.62F, 1.28F)
        Dim safeContentScale As Single = ClampScale(contentScale, 0.62F, 1.28F)
        Dim safeGapScale As Single = ClampScale(gapScale, 0.6F, 1.22F)

        ResponsiveProfile = resolvedProfile
        Dpi = safeDpi
        ' Uses the smaller of chrome and content scale, clamped again to 0.64–1.28. For example,
        ' chrome 0.62 and content 0.9 give 0.64, so a DPI of 2 yields a MetricDpi of 1.28.
        MetricDpi = safeDpi * ClampScale(Math.Min(safeChromeScale, safeContentScale), 0.64F, 1.28F)

        ' DIP values stay free of DPI; PaddingPx converts below, so padding never drops under 6
        ' DIP.
        PaddingDip = Math.Max(6.0F, Values.AppliedFiltersBarTokens.PaddingDip * safeChromeScale)

        ' The content scale is first held within a band (0.82–1.12 here), so a content scale of
        ' 0.7 sizes the bar as if it were 0.82. The 180 DIP floor applies after that.
        PreferredWidthDip = Math.Max(180.0F, Values.AppliedFiltersBarTokens.PreferredWidthDip * Math.Min(Math.Max(safeContentScale, 0.82F), 1.12F))
        PreferredHeightDip = Math.Max(72.0F, Values.AppliedFiltersBarTokens.PreferredHeightDip * Math.Min(Math.Max(safeContentScale, 0.78F), 1.14F))
        ' Minimum sizes can shrink with content scale but never grow, because the scale is capped
        ' at 1.
        MinWidthDip = Math.Max(120.0F, Values.AppliedFiltersBarTokens.MinWidthDip * Math.Min(safeContentScale, 1.0F))
        MinHeightDip = Math.Max(42.0F, Values.AppliedFiltersBarTokens.MinHeightDip * Math.Min(safeContentScale, 1.0F))
        ' Flooring at PreferredWidthDip keeps MaxWidthDip from ever being smaller than the
        ' preferred width.
        MaxWidthDip = Math.Max(PreferredWidthDip, Values.AppliedFiltersBarTokens.MaxWidthDip * Math.Min(Math.Max(safeContentScale, 0.9F), 1.12F))

        PaddingPx = PaddingDip * safeDpi

        ' Pixel metrics use the form token × DPI × scale, with a floor of a literal DIP × DPI. The
        ' floor follows DPI but ignores the scales. At DPI 2 the header can't go below 40 px.
        HeaderHeightPx = Math.Max(20.0F * safeDpi, Values.AppliedFiltersBarTokens.HeaderHeightDip * safeDpi * safeChromeScale)
        ' The floor of 0 only keeps the footer height from going negative; a zero token gives a
        ' zero-height footer.
        FooterHeightPx = Math.Max(0.0F, Values.AppliedFiltersBarTokens.FooterHeightDip * safeDpi * safeChromeScale)
        ' The gaps use literal 8 and 6 DIP bases, not tokens. At DPI 1 and gap scale 0.6 the
        ' header gap is 4.8 px, which is above its 2 px floor.
        HeaderGapPx = Math.Max(2.0F * safeDpi, 8.0F * safeDpi * safeGapScale)
        FooterGapPx = Math.Max(2.0F * safeDpi, 6.0F * safeDpi * safeGapScale)

        ChipHeightPx = Math.Max(18.0F * safeDpi, Values.AppliedFiltersBarTokens.ChipHeightDip * safeDpi * safeContentScale)
        ChipGapPx = Math.Max(2.0F * safeDpi, Values.AppliedFiltersBarTokens.ChipGapDip * safeDpi * safeGapScale)
        ' The radius floor is an absolute 1 px and does not scale with DPI. The same holds for
        ' CloseGlyphStrokePx.
        ChipRadiusPx = Math.Max(1.0F, Values.AppliedFiltersBarTokens.ChipRadiusDip * safeDpi * safeChromeScale)
        ChipCloseBoxPx = Math.Max(12.0F * safeDpi, Values.AppliedFiltersBarTokens.ChipCloseBoxDip * safeDpi * safeChromeScale)
        ChipCloseGapPx = Math.Max(2.0F * safeDpi, Values.AppliedFiltersBarTokens.ChipCloseGapDip * safeDpi * safeGapScale)
        ChipTextInsetPx = Math.Max(6.0F * safeDpi, 12.0F * safeDpi * safeChromeScale)

        ' The pill width and ClearAllWidthPx have no floor and shrink freely with content scale.
        ' For example, ClearAll at DPI 1 and content 0.72 is 78 × 0.72 = 56.16 px.
        SavedViewPillWidthPx = Values.AppliedFiltersBarTokens.SavedViewPillWidthDip * safeDpi * safeContentScale
        SavedViewPillHeightPx = Math.Max(18.0F * safeDpi, Values.AppliedFiltersBarTokens.SavedViewPillHeightDip * safeDpi * safeChromeScale)
        SavedViewTextInsetPx = Math.Max(6.0F * safeDpi, 12.0F * safeDpi * safeChromeScale)
        ClearAllWidthPx = 78.0F * safeDpi * safeContentScale
        ClearAllTextInsetPx = Math.Max(4.0F * safeDpi, 8.0F * safeDpi * safeChromeScale)
        HeaderPillGapPx = Math.Max(3.0F * safeDpi, 8.0F * safeDpi * safeGapScale)
        CloseGlyphPadPx = Math.Max(3.0F * safeDpi, 5.5F * safeDpi * safeChromeScale)
        CloseGlyphStrokePx = Math.Max(1.0F, 1.25F * safeDpi * safeChromeScale)

        ' Full, Dense and Compact allow two rows and Minimal allows one. Any other mode, such as
        ' Collapsed, gives 0.
        Select Case resolvedProfile.Mode
            Case DRAVOLIOResponsiveLayoutMode.Full, DRAVOLIOResponsiveLayoutMode.Dense
                MaxVisibleRows = 2
            Case DRAVOLIOResponsiveLayoutMode.Compact
                MaxVisibleRows = 2
            Case DRAVOLIOResponsiveLayoutMode.Minimal
                MaxVisibleRows = 1
            Case Else
                MaxVisibleRows = 0
        End Select

        ' Minimal hides the footer but keeps the saved-view pill; only Collapsed hides the pill.
        HideFooter = resolvedProfile.IsMinimalOrSmaller
        HideSavedViewPill = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
    End Sub

    Friend Shared Function Create(ctx As JalriRexContext, availableBoundsPx As SkiaSharp.SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOAppliedFiltersBarLayoutPlan
        Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
    End Function

    ''' <summary>
    ''' EnsureContext normalizes the incoming context. Then any width or height that is non-finite
    ''' or not positive is replaced. For example, an infinite measure width is resolved as 720.
    ''' </summary>
    Friend Shared Function CreateForMeasure(context As DRAVOLIOSizeContext, sizeIntent As DRAVOLIOSize) As DRAVOLIOAppliedFiltersBarLayoutPlan
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim availableWidth As Single = ResolveFinite(sizeContext.AvailableSize.Width, 720.0F)
        Dim availableHeight As Single = ResolveFinite(sizeContext.AvailableSize.Height, 196.0F)
        Return Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
            sizeContext.IntegrationContext,
            New SkiaSharp.SKSize(availableWidth, availableHeight),
            sizeIntent,
            Thresholds))
    End Function

    ''' <summary>
    ''' Collapsed mode caps the scales before the constructor clamps them. Chrome 1.0 becomes 0.66,
    ''' still above the constructor's 0.62 floor. The gap cap of 0.62 sits just above the gap clamp
    ''' minimum of 0.6.
    ''' </summary>
    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOAppliedFiltersBarLayoutPlan
        Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile =
            If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))
        Dim chromeScale As Single = resolvedProfile.ChromeScale
        Dim contentScale As Single = resolvedProfile.ContentScale
        Dim gapScale As Single = resolvedProfile.GapScale
        If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            chromeScale = Math.Min(chromeScale, 0.66F)
            contentScale = Math.Min(contentScale, 0.72F)
            gapScale = Math.Min(gapScale, 0.62F)
        End If
        Return New DRAVOLIOAppliedFiltersBarLayoutPlan(resolvedProfile, chromeScale, contentScale, gapScale)
    End Function

    Private Shared Function ResolveFinite(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
        Return value
    End Function

    Private Shared Function SanitizeScale(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
        Return value
    End Function

    ''' <summary>
    ''' Sanitizing before clamping maps NaN or zero to 1 rather than to minValue. For example, NaN
    ''' with the range 0.62–1.28 gives 1.0.
    ''' </summary>
    Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
        Dim safe As Single = SanitizeScale(value, 1.0F)
        If safe < minValue Then Return minValue
        If safe > maxValue Then Return maxValue
        Return safe
    End Function

End Class
End Namespace
