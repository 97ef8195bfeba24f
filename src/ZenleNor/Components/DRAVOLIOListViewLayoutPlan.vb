' Turns a responsive layout profile and the list view's requested row, header and icon sizes into
' a fixed set of pixel measurements for rows, tiles and large-icon cells. The context-based Create
' resolves a profile from the theme and available bounds and passes it to the profile-based
' Create. That overload clamps the profile's content, chrome and gap scales, multiplies collection
' tokens by the dpi scale and the matching factor, and applies per-mode limits. The private
' constructor floors every value again and records which text is shown, so a plan does not change
' once built.
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOListViewLayoutPlan
    ''' <summary>
    ''' Both Create overloads and the constructor's fallback use these thresholds, so every profile
    ''' built here, including the default one, is resolved against the same values.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        360.0F,
        260.0F,
        280.0F,
        190.0F,
        190.0F,
        118.0F,
        112.0F,
        56.0F)

    ''' <summary>
    ''' Resolves the profile from the theme, the available pixel bounds and the size intent, then
    ''' leaves all sizing to the profile-based overload.
    ''' </summary>
    Friend Shared Function Create(ctx As JalriRexContext,
                                  availableBoundsPx As SKRect,
                                  sizeIntent As DRAVOLIOSize,
                                  viewMode As DRAVOLIOListViewMode,
                                  rowHeightDip As Single,
                                  headerHeightDip As Single,
                                  iconSizeDip As Single) As DRAVOLIOListViewLayoutPlan
        Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds)
        Return Create(profile, viewMode, rowHeightDip, headerHeightDip, iconSizeDip)
    End Function

    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile,
                                  viewMode As DRAVOLIOListViewMode,
                                  rowHeightDip As Single,
                                  headerHeightDip As Single,
                                  iconSizeDip As Single) As DRAVOLIOListViewLayoutPlan
        ' A missing profile is replaced by one resolved from an empty context and an empty size
        ' with the default size intent, so a plan can still be built.
        profile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
            DRAVOLIOSizeLayoutIntegrationContext.Empty,
            SKSize.Empty,
            DRAVOLIOSize.Default,
            Thresholds))

        ' ClampScale turns NaN, infinite or non-positive scales into 1 and clamps the rest; for
        ' example, a content scale of 1.5 becomes 1.28 and 0.3 becomes 0.62.
        Dim contentScale = ClampScale(profile.ContentScale, 0.62F, 1.28F)
        Dim chromeScale = ClampScale(profile.ChromeScale, 0.62F, 1.24F)
        Dim gapScale = ClampScale(profile.GapScale, 0.55F, 1.2F)
        ' Collapsed mode caps the scales further, so a clamped content scale of 1.1 drops to 0.68
        ' while 0.62 stays as it is.
        If profile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            contentScale = Math.Min(contentScale, 0.68F)
            chromeScale = Math.Min(chromeScale, 0.68F)
            gapScale = Math.Min(gapScale, 0.6F)
        End If
        ' The requested row height is sanitized and raised to the token minimum. After scaling it
        ' is again held at or above that minimum times the dpi scale, so a content scale below 1
        ' can shrink rows only down to the minimum row height.
        Dim rowHeightSource = Math.Max(ZenleNor.Values.CollectionTokens.RowMinHeightDip, SanitizeLength(rowHeightDip))
        Dim rowH = Math.Max(ZenleNor.Values.CollectionTokens.RowMinHeightDip * profile.DpiScale, rowHeightSource * profile.DpiScale * contentScale)
        ' Group header rows ignore any caller value; they use the token height scaled by chrome
        ' and are floored the same way as normal rows.
        Dim groupHeaderRowH = Math.Max(ZenleNor.Values.CollectionTokens.RowMinHeightDip * profile.DpiScale, ZenleNor.Values.CollectionTokens.GroupHeaderRowHeightDip * profile.DpiScale * chromeScale)
        ' The column header exists only in Details mode and never when collapsed. Minimal mode
        ' caps it at 24 times the dpi scale, for example 48 px at a dpi scale of 2, even when the
        ' token minimum would be larger.
        Dim headerH As Single = 0.0F
        If viewMode = DRAVOLIOListViewMode.Details AndAlso profile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed Then
            headerH = Math.Max(ZenleNor.Values.CollectionTokens.ListViewHeaderMinHeightDip * profile.DpiScale * chromeScale, SanitizeLength(headerHeightDip) * profile.DpiScale * chromeScale)
            If profile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal Then headerH = Math.Min(headerH, 24.0F * profile.DpiScale)
        End If
        ' Tile rows are never shorter than normal rows. Tile icons start from at least the token
        ' tile icon size before scaling and are floored at the icon minimum afterwards.
        Dim tileRowH = Math.Max(rowH, ZenleNor.Values.CollectionTokens.TileRowHeightDip * profile.DpiScale * contentScale)
        Dim rawIconSize = Math.Max(ZenleNor.Values.CollectionTokens.TileIconSizeDip, SanitizeLength(iconSizeDip))
        Dim tileIconSize = Math.Max(ZenleNor.Values.CollectionTokens.IconMinSizeDip * profile.DpiScale, rawIconSize * profile.DpiScale * contentScale)
        Dim largeW = ZenleNor.Values.CollectionTokens.LargeIconTileWidthDip * profile.DpiScale * contentScale
        Dim largeH = ZenleNor.Values.CollectionTokens.LargeIconTileHeightDip * profile.DpiScale * contentScale
        ' The lower bound for large-icon tiles is 48, 58 or 72 times the dpi scale for Collapsed,
        ' Minimal and other modes; for example, Minimal at a dpi scale of 1.25 gives 72.5 px. The
        ' upper bound for each dimension is 1.2 times its token size, without the content scale.
        Dim largeMin = (If(profile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed, 48.0F, If(profile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal, 58.0F, 72.0F))) * profile.DpiScale
        Dim largeMax = ZenleNor.Values.CollectionTokens.LargeIconTileWidthDip * profile.DpiScale * 1.2F
        largeW = Clamp(largeW, largeMin, largeMax)
        largeH = Clamp(largeH, largeMin, ZenleNor.Values.CollectionTokens.LargeIconTileHeightDip * profile.DpiScale * 1.2F)

        ' Secondary tile text is shown only outside Collapsed and Minimal modes, while large-icon
        ' captions are hidden only in Collapsed mode.
        Return New DRAVOLIOListViewLayoutPlan(profile:=profile,
                                         rowHeight:=rowH,
                                         groupHeaderRowHeight:=groupHeaderRowH,
                                         headerHeight:=headerH,
                                         surfacePadding:=ZenleNor.Values.CollectionTokens.SurfaceInnerPaddingDip * profile.DpiScale * chromeScale,
                                         tileRowHeight:=tileRowH,
                                         tileIconSize:=tileIconSize,
                                         tileIconLeft:=ZenleNor.Values.CollectionTokens.TileIconLeftDip * profile.DpiScale * gapScale,
                                         tileTextGap:=ZenleNor.Values.CollectionTokens.TileTextGapDip * profile.DpiScale * gapScale,
                                         tileTextTop:=ZenleNor.Values.CollectionTokens.TileTextTopDip * profile.DpiScale * chromeScale,
                                         tileSubTextTop:=ZenleNor.Values.CollectionTokens.TileSubTextTopDip * profile.DpiScale * chromeScale,
                                         tileBottomPad:=ZenleNor.Values.CollectionTokens.TileBottomPadDip * profile.DpiScale * chromeScale,
                                         largeIconTileSize:=New SKSize(largeW, largeH),
                                         largeIconTilePad:=ZenleNor.Values.CollectionTokens.LargeIconTilePadDip * profile.DpiScale * gapScale,
                                         largeIconIconSize:=ZenleNor.Values.CollectionTokens.LargeIconViewIconSizeDip * profile.DpiScale * contentScale,
                                         largeIconTopPad:=ZenleNor.Values.CollectionTokens.LargeIconTopPadDip * profile.DpiScale * chromeScale,
                                         largeIconTextGap:=ZenleNor.Values.CollectionTokens.LargeIconTextGapDip * profile.DpiScale * gapScale,
                                         largeIconTextHeight:=ZenleNor.Values.CollectionTokens.LargeIconTextHeightDip * profile.DpiScale * contentScale,
                                         largeIconTextSidePad:=ZenleNor.Values.CollectionTokens.LargeIconTextSidePadDip * profile.DpiScale * gapScale,
                                         largeIconTextBottomPad:=ZenleNor.Values.CollectionTokens.LargeIconTextBottomPadDip * profile.DpiScale * chromeScale,
                                         largeIconRadius:=8.0F * profile.DpiScale * chromeScale,
                                         tileSecondaryTextVisible:=profile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso profile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal,
                                         largeIconTextVisible:=profile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed)
    End Function

    ''' <summary>
    ''' All measurements are in pixels, already multiplied by the profile's dpi scale, and only the
    ''' constructor sets them.
    ''' </summary>
    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property RowHeightPx As Single
    Friend ReadOnly Property GroupHeaderRowHeightPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property SurfacePaddingPx As Single
    Friend ReadOnly Property TileRowHeightPx As Single
    Friend ReadOnly Property TileIconSizePx As Single
    Friend ReadOnly Property TileIconLeftPx As Single
    Friend ReadOnly Property TileTextGapPx As Single
    Friend ReadOnly Property TileTextTopPx As Single
    Friend ReadOnly Property TileSubTextTopPx As Single
    Friend ReadOnly Property TileBottomPadPx As Single
    Friend ReadOnly Property LargeIconTileSizePx As SKSize
    Friend ReadOnly Property LargeIconTilePadPx As Single
    Friend ReadOnly Property LargeIconIconSizePx As Single
    Friend ReadOnly Property LargeIconTopPadPx As Single
    Friend ReadOnly Property LargeIconTextGapPx As Single
    Friend ReadOnly Property LargeIconTextHeightPx As Single
    Friend ReadOnly Property LargeIconTextSidePadPx As Single
    Friend ReadOnly Property LargeIconTextBottomPadPx As Single
    Friend ReadOnly Property LargeIconRadiusPx As Single
    Friend ReadOnly Property ShowTileSecondaryText As Boolean
    Friend ReadOnly Property ShowLargeIconText As Boolean
    Friend ReadOnly Property IsCollapsed As Boolean

    ''' <summary>
    ''' Repeats the null-profile fallback and floors every value: sizes and the corner radius at 1
    ''' px, and the header height, paddings and gaps at 0.
    ''' </summary>
    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                    rowHeight As Single,
                    groupHeaderRowHeight As Single,
                    headerHeight As Single,
                    surfacePadding As Single,
                    tileRowHeight As Single,
                    tileIconSize As Single,
                    tileIconLeft As Single,
                    tileTextGap As Single,
                    tileTextTop As Single,
                    tileSubTextTop As Single,
                    tileBottomPad As Single,
                    largeIconTileSize As SKSize,
                    largeIconTilePad As Single,
                    largeIconIconSize As Single,
                    largeIconTopPad As Single,
                    largeIconTextGap As Single,
                    largeIconTextHeight As Single,
                    largeIconTextSidePad As Single,
                    largeIconTextBottomPad As Single,
                    largeIconRadius As Single,
                    tileSecondaryTextVisible As Boolean,
                    largeIconTextVisible As Boolean)
        Dim source = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        _ResponsiveProfile = source
        ' Dpi mirrors the stored profile's dpi scale rather than being passed in separately.
        _Dpi = source.DpiScale
        _RowHeightPx = Math.Max(1.0F, rowHeight)
        _GroupHeaderRowHeightPx = Math.Max(1.0F, groupHeaderRowHeight)
        _HeaderHeightPx = Math.Max(0.0F, headerHeight)
        _SurfacePaddingPx = Math.Max(0.0F, surfacePadding)
        ' This reads RowHeightPx, so it must stay after the row height assignment to keep tile
        ' rows at least as tall as normal rows.
        _TileRowHeightPx = Math.Max(RowHeightPx, tileRowHeight)
        _TileIconSizePx = Math.Max(1.0F, tileIconSize)
        _TileIconLeftPx = Math.Max(0.0F, tileIconLeft)
        _TileTextGapPx = Math.Max(0.0F, tileTextGap)
        _TileTextTopPx = Math.Max(0.0F, tileTextTop)
        _TileSubTextTopPx = Math.Max(0.0F, tileSubTextTop)
        _TileBottomPadPx = Math.Max(0.0F, tileBottomPad)
        _LargeIconTileSizePx = New SKSize(Math.Max(1.0F, largeIconTileSize.Width),
                                          Math.Max(1.0F, largeIconTileSize.Height))
        _LargeIconTilePadPx = Math.Max(0.0F, largeIconTilePad)
        _LargeIconIconSizePx = Math.Max(1.0F, largeIconIconSize)
        _LargeIconTopPadPx = Math.Max(0.0F, largeIconTopPad)
        _LargeIconTextGapPx = Math.Max(0.0F, largeIconTextGap)
        _LargeIconTextHeightPx = Math.Max(0.0F, largeIconTextHeight)
        _LargeIconTextSidePadPx = Math.Max(0.0F, largeIconTextSidePad)
        _LargeIconTextBottomPadPx = Math.Max(0.0F, largeIconTextBottomPad)
        _LargeIconRadiusPx = Math.Max(1.0F, largeIconRadius)
        _ShowTileSecondaryText = tileSecondaryTextVisible
        _ShowLargeIconText = largeIconTextVisible
        ' Derived from the profile actually stored, including the fallback one.
        _IsCollapsed = source.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
    End Sub

    ''' <summary>
    ''' Invalid or negative lengths become 0, which lets the caller's Math.Max fall back to the
    ''' token minimum instead of carrying NaN into the layout.
    ''' </summary>
    Private Shared Function SanitizeLength(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

    ''' <summary>
    ''' Unusable input returns the neutral scale 1 unclamped, which leaves sizes at their unscaled
    ''' token values.
    ''' </summary>
    Private Shared Function ClampScale(value As Single,
                                       minValue As Single,
                                       maxValue As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
        Return Clamp(value, minValue, maxValue)
    End Function

    ''' <summary>
    ''' Tests the lower bound first, so if minValue exceeds maxValue, inputs below minValue return
    ''' minValue and all others return maxValue.
    ''' </summary>
    Private Shared Function Clamp(value As Single,
                                       minValue As Single,
                                       maxValue As Single) As Single
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function
End Class
End Namespace
