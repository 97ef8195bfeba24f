' Turns a responsive layout profile into pixel metrics for a tile grid: tile size, safe inset,
' horizontal gap range, vertical gap and minimum work size. A plan can be built from a theme
' context and available bounds, which the resolver maps to a profile using the shared Thresholds,
' or directly from a profile. Both routes end in the profile overload, which scales fixed base
' sizes by DPI and by clamped content, gap and chrome scales. The private constructor then clamps
' every metric again, so a plan never holds a negative inset or gap, a tile size under one pixel,
' or a MaxGapXPx below MinGapXPx.
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Immutable layout intent and metrics for a built-in responsive tile grid.
    ''' Collapsed tiles get compressed content, gap and chrome scales.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileBoxLayoutPlan

        ''' <summary>
        ''' Breakpoints passed to the resolver on every path, including the fallback profile built
        ''' when no profile is supplied.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
                360.0F,
                260.0F,
                270.0F,
                190.0F,
                180.0F,
                112.0F,
                96.0F,
                56.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricScale As Single

        Friend ReadOnly Property TileSizePx As Single
        Friend ReadOnly Property SafeInsetPx As Single
        Friend ReadOnly Property MinGapXPx As Single
        Friend ReadOnly Property MaxGapXPx As Single
        Friend ReadOnly Property GapYPx As Single
        Friend ReadOnly Property MinWorkSizePx As Single
        Friend ReadOnly Property IsCollapsed As Boolean

        Private Sub New(
                profile As DRAVOLIOResponsiveLayoutProfile,
                metricScale As Single,
                tileSizePx As Single,
                safeInsetPx As Single,
                minGapXPx As Single,
                maxGapXPx As Single,
                gapYPx As Single,
                minWorkSizePx As Single)

            ' Same fallback as in Create, so Dpi and IsCollapsed are always read from a profile
            ' that is not Nothing.
            Dim actualProfile As DRAVOLIOResponsiveLayoutProfile = If(
                    profile,
                    DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                            DRAVOLIOSizeLayoutIntegrationContext.Empty,
                            SKSize.Empty,
                            DRAVOLIOSize.Default,
                            Thresholds))

            Me.ResponsiveProfile = actualProfile
            Me.Dpi = actualProfile.DpiScale
            ' MetricScale receives the content scale and is held to 0.62 through 1.28, the same
            ' range Create applies to that scale.
            Me.MetricScale = Math.Max(0.62F, Math.Min(1.28F, metricScale))
            Me.TileSizePx = Math.Max(1.0F, tileSizePx)
            Me.SafeInsetPx = Math.Max(0.0F, safeInsetPx)
            Me.MinGapXPx = Math.Max(0.0F, minGapXPx)
            ' Raising the maximum to at least the minimum keeps the gap range ordered: a minimum
            ' of 12 and a maximum of 8 are stored as 12 and 12.
            Me.MaxGapXPx = Math.Max(Me.MinGapXPx, maxGapXPx)
            Me.GapYPx = Math.Max(0.0F, gapYPx)
            Me.MinWorkSizePx = Math.Max(1.0F, minWorkSizePx)
            Me.IsCollapsed = (actualProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed)
        End Sub

        Friend Shared Function Create(
                ctx As JalriRexContext,
                availableBoundsPx As SKRect,
                sizeIntent As DRAVOLIOSize) As DRAVOLIOTileBoxLayoutPlan

            Return Create(
                    DRAVOLIOResponsiveLayoutResolver.FromTheme(
                            ctx,
                            availableBoundsPx,
                            sizeIntent,
                            Thresholds))
        End Function

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTileBoxLayoutPlan
            Dim actualProfile As DRAVOLIOResponsiveLayoutProfile = If(
                    profile,
                    DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                            DRAVOLIOSizeLayoutIntegrationContext.Empty,
                            SKSize.Empty,
                            DRAVOLIOSize.Default,
                            Thresholds))

            ' Each scale is clamped to its own range. A NaN, infinite or non-positive value
            ' becomes 1, not the lower bound.
            Dim contentScale As Single = ClampScale(actualProfile.ContentScale, 0.62F, 1.28F)
            Dim gapScale As Single = ClampScale(actualProfile.GapScale, 0.55F, 1.2F)
            Dim chromeScale As Single = ClampScale(actualProfile.ChromeScale, 0.62F, 1.24F)

            ' Collapsed mode caps all three scales further, so collapsed tiles stay compact even
            ' when the profile asks for larger ones.
            If actualProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                contentScale = Math.Min(contentScale, 0.66F)
                gapScale = Math.Min(gapScale, 0.58F)
                chromeScale = Math.Min(chromeScale, 0.66F)
            End If

            ' Example: with DpiScale 1.5 in collapsed mode (content scale 0.66), 92 × 1.5 × 0.66 ≈
            ' 91.08. That is above the collapsed floor of 44 × 1.5 = 66, so the tile is about 91
            ' px. The floor wins only when the scaled size falls below it.
            Dim baseTileSize As Single = 92.0F * actualProfile.DpiScale * contentScale
            Dim minFamilyTileSize As Single =
                    If(actualProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed,
                       44.0F * actualProfile.DpiScale,
                       If(actualProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal,
                          56.0F * actualProfile.DpiScale,
                          72.0F * actualProfile.DpiScale))
            baseTileSize = Math.Max(minFamilyTileSize, baseTileSize)

            ' Arguments in order: content scale, tile size, safe inset from the chrome scale, then
            ' minimum and maximum horizontal gap and vertical gap from the gap scale. The last is
            ' the minimum work size, 18 dp when collapsed and 40 dp otherwise. All values are in
            ' pixels.
            Return New DRAVOLIOTileBoxLayoutPlan(
                actualProfile,
                contentScale,
                baseTileSize,
                8.0F * actualProfile.DpiScale * chromeScale,
                10.0F * actualProfile.DpiScale * gapScale,
                28.0F * actualProfile.DpiScale * gapScale,
                14.0F * actualProfile.DpiScale * gapScale,
                If(actualProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed,
                   18.0F * actualProfile.DpiScale,
                   40.0F * actualProfile.DpiScale))
        End Function

        ''' <summary>
        ''' Bounds are inclusive: 1.4 with a range of 0.55 to 1.2 returns 1.2, and 0.55 itself is
        ''' returned unchanged.
        ''' </summary>
        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

    End Class

End Namespace
