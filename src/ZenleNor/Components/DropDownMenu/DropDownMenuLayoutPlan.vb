' Turns a resolved responsive layout profile into the dpi values the drop-down menu layout uses.
' Create resolves a profile from the theme context, viewport and size intent using the shared
' Thresholds. The constructor clamps the profile's scales and tightens them further in collapsed
' mode. It stores the raw DpiScale alongside MetricDpi, which is DpiScale multiplied by the
' smallest of the three clamped scales.
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Imports SkiaSharp

Namespace ZenleNor.Components.DropDownMenu

    Friend NotInheritable Class DropDownMenuLayoutPlan

        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            260.0F,
            260.0F,
            180.0F,
            190.0F,
            132.0F,
            124.0F,
            92.0F,
            64.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property IsCollapsed As Boolean

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A null profile falls back to one resolved from an empty context and an empty size
            ' with the default size intent.
            Dim resolved = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))

            Dim chromeScale = ClampScale(resolved.ChromeScale, 0.64F, 1.22F)
            Dim contentScale = ClampScale(resolved.ContentScale, 0.64F, 1.22F)
            Dim gapScale = ClampScale(resolved.GapScale, 0.56F, 1.18F)

            If resolved.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.68F)
                contentScale = Math.Min(contentScale, 0.72F)
                gapScale = Math.Min(gapScale, 0.6F)
            End If

            _ResponsiveProfile = resolved
            _Dpi = resolved.DpiScale
            ' Example: DpiScale 1.5 with scales 1.0, 0.9 and 0.8 gives a MetricDpi of 1.2; in
            ' collapsed mode the 0.6 cap on the gap scale keeps it at 0.9 or less.
            _MetricDpi = resolved.DpiScale * Math.Min(chromeScale, Math.Min(contentScale, gapScale))
            _IsCollapsed = resolved.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext,
                                      viewportBoundsPx As SKRect,
                                      sizeIntent As DRAVOLIOSize) As DropDownMenuLayoutPlan
            Return New DropDownMenuLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx,
                viewportBoundsPx,
                sizeIntent,
                Thresholds))
        End Function

        ''' <summary>
        ''' NaN, infinite, zero or negative scales become the neutral 1.0 rather than the minimum.
        ''' </summary>
        Private Shared Function ClampScale(value As Single, minimum As Single, maximum As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function

    End Class

End Namespace
