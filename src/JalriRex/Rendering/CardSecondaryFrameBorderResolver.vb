Imports SkiaSharp
Imports JalriRex.Values

Namespace JalriRex.Rendering
    Friend NotInheritable Class CardSecondaryFrameBorderResolver
        Private Sub New()
        End Sub
        ' Secondary child-frame and managed card-family borders intentionally reuse
        ' the same luminous outer / inner / highlight split so every user-facing frame
        ' shell follows the same border language as the unified panel shells. Cards and
        ' child/sub frames must share the same border-strength policy as their main shells.

        Friend Shared Function Resolve(ctx As Theming.ThemeContext,
                                       Optional strength As FrameSurfaceStrength = FrameSurfaceStrength.Level6) As FrameSurfaceBorderSpec
            ' These fallback white tones apply when the theme has no surface.
            Dim outer = New SKColor(255, 255, 255, 58)
            Dim inner = New SKColor(255, 255, 255, 32)
            Dim highlight = New SKColor(255, 255, 255, 62)
            Dim glow = New SKColor(255, 255, 255, 12)

            If ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing AndAlso ctx.Theme.Surface IsNot Nothing Then
                Dim surface = ctx.Theme.Surface
                ' The accent is the brand highlight when a brand is set. Otherwise it is
                ' BorderOuter itself, so the 10% outer mix leaves BorderOuter's colour unchanged.
                Dim accent = surface.BorderOuter
                If ctx.Theme.Brand IsNot Nothing Then
                    accent = ctx.Theme.Brand.BrandHighlight
                End If

                outer = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, accent, 0.10F), 72.0F)
                inner = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderInner, SKColors.White, 0.34F), 42.0F)
                highlight = ColorMath.WithAlpha(
                    ColorMath.Mix(
                        ColorMath.Mix(surface.BorderInner, SKColors.White, 0.42F),
                        accent,
                        0.08F),
                    64.0F)
                glow = ColorMath.WithAlpha(ColorMath.Mix(surface.BackgroundColdTint, accent, 0.16F), 22.0F)
            End If

            ' The highlight colour fills the hairline slot of the shared border palette; strength
            ' defaults to Level6.
            Return FrameSurfaceFactory.BuildBorder(New FrameSurfaceBorderPalette With {
                .OuterColor = outer,
                .InnerColor = inner,
                .HairlineColor = highlight,
                .GlowColor = glow
            }, strength)
        End Function
    End Class
End Namespace
