Imports SkiaSharp

Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

    ''' <summary>
    ''' Internal grid layout policy. Keeps compact, inset, header-hide, and
    ''' row-selector decisions out of the render method.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridLayoutPlan

        ''' <summary>
        ''' Responsive layout profile resolved from the theme, bounds, and intent.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile

        ''' <summary>
        ''' Effective device scale.
        ''' </summary>
        Friend ReadOnly Property Dpi As Single

        ''' <summary>
        ''' Device scale combined with responsive metric compaction.
        ''' </summary>
        Friend ReadOnly Property MetricDpi As Single

        ''' <summary>
        ''' Header height in pixels after responsive decisions.
        ''' </summary>
        Friend ReadOnly Property HeaderHeightPx As Single

        ''' <summary>
        ''' Row height in pixels after responsive compaction.
        ''' </summary>
        Friend ReadOnly Property RowHeightPx As Single

        ''' <summary>
        ''' Inset used between the grid surface edge and the outer grid edge.
        ''' </summary>
        Friend ReadOnly Property SurfaceInsetPx As Single

        ''' <summary>
        ''' Inset used between the inner data rectangle and the cell content.
        ''' </summary>
        Friend ReadOnly Property ContentInsetPx As Single

        ''' <summary>
        ''' Whether the column header band is visible.
        ''' </summary>
        Friend ReadOnly Property ShowHeader As Boolean

        ''' <summary>
        ''' Whether the row selector chrome is visible.
        ''' </summary>
        Friend ReadOnly Property ShowRowSelector As Boolean

        ''' <summary>
        ''' Whether the totals footer band is visible.
        ''' </summary>
        Friend ReadOnly Property ShowSummaryFooter As Boolean

        Private Sub New(
            responsiveProfile As DRAVOLIOResponsiveLayoutProfile,
            dpi As Single,
            metricDpi As Single,
            headerHeightPx As Single,
            rowHeightPx As Single,
            surfaceInsetPx As Single,
            contentInsetPx As Single,
            showHeader As Boolean,
            showRowSelector As Boolean,
            showSummaryFooter As Boolean)

            Me._ResponsiveProfile = responsiveProfile
            Me._Dpi = SanitizeScale(dpi)
            Me._MetricDpi = SanitizeScale(metricDpi)
            ' These clamps repeat the floors from Create, so no header or inset is negative and no
            ' row is shorter than 1 px.
            Me._HeaderHeightPx = Math.Max(0.0F, headerHeightPx)
            Me._RowHeightPx = Math.Max(1.0F, rowHeightPx)
            Me._SurfaceInsetPx = Math.Max(0.0F, surfaceInsetPx)
            Me._ContentInsetPx = Math.Max(0.0F, contentInsetPx)
            Me._ShowHeader = showHeader
            Me._ShowRowSelector = showRowSelector
            Me._ShowSummaryFooter = showSummaryFooter
        End Sub

        Friend Shared Function Create(
            ctx As JalriRexContext,
            boundsPx As SKRect,
            sizeIntent As DRAVOLIOSize,
            headerHeightDip As Single,
            rowHeightDip As Single) As DRAVOLIODataGridLayoutPlan

            Dim dpi = ResolveDpi(ctx)
            Dim responsiveThresholds As New DRAVOLIOResponsiveLayoutThresholds(
                520.0F,
                320.0F,
                420.0F,
                260.0F,
                320.0F,
                190.0F,
                220.0F,
                120.0F)

            Dim responsiveProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx,
                boundsPx,
                sizeIntent,
                responsiveThresholds)

            Dim metricDpi = dpi * ResolveMetricScale(responsiveProfile)
            ' The header needs the larger of 36 dip at device scale and 24 dip at compacted scale.
            ' Example: dpi 1.5 and metricDpi 1.2 need 54 px of height.
            Dim showHeader =
                Not responsiveProfile.IsCollapsed AndAlso
                boundsPx.Height >= Math.Max(36.0F * dpi, 24.0F * metricDpi)

            ' Width is measured at device scale, so compaction alone never hides the row selector.
            Dim showRowSelector =
                responsiveProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso
                boundsPx.Width >= 180.0F * dpi

            ' The footer depends only on the profile, not on the bounds.
            Dim showSummaryFooter = Not responsiveProfile.IsMinimalOrSmaller

            ' A hidden header gets a height of 0. Rows never shrink below 16 dip at device scale.
            ' Example: a 20 dip row at metricDpi 0.68 gives 13.6 px, raised to 16 px.
            Return New DRAVOLIODataGridLayoutPlan(
                responsiveProfile,
                dpi,
                metricDpi,
                If(showHeader, Math.Max(1.0F, headerHeightDip * metricDpi), 0.0F),
                Math.Max(16.0F * dpi, rowHeightDip * metricDpi),
                DataGridTokens.ToPx(1.0F, metricDpi),
                DataGridTokens.ToPx(6.0F, metricDpi),
                showHeader,
                showRowSelector,
                showSummaryFooter)
        End Function

        Private Shared Function ResolveMetricScale(profile As DRAVOLIOResponsiveLayoutProfile) As Single
            ' A missing profile means no compaction.
            If profile Is Nothing Then Return 1.0F

            Dim scale = Math.Min(profile.ChromeScale, profile.GapScale)
            If profile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                scale = Math.Min(scale, 0.68F)
            End If

            ' Collapsed profiles are capped at 0.68 before this clamp raises them back to 0.68, so
            ' collapsed layouts always get exactly 0.68. Example: ChromeScale 0.9 and GapScale 0.8
            ' give 0.8, which at dpi 1.5 makes metricDpi 1.2.
            Return Math.Min(1.24F, Math.Max(0.68F, scale))
        End Function

        Private Shared Function ResolveDpi(ctx As JalriRexContext) As Single
            If ctx Is Nothing Then Return 1.0F
            Return SanitizeScale(ctx.Dpi)
        End Function

        Private Shared Function SanitizeScale(value As Single) As Single
            ' NaN, infinite, zero or negative scales fall back to 1.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return value
        End Function

    End Class

End Namespace
