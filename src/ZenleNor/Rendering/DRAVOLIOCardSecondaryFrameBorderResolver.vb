Imports ZenleNor.Values
Imports ZenleNor.Theming

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Resolves the cold secondary frame line used by raised CARD family items.
    '''
    ''' <para><b>STRENGTH:</b> Level 6 (proposal form)</para>
    ''' <para>
    ''' Level 6 is sharper and colder than the primary card frame. It remains
    ''' determined from theme subtokens and currently has no stronger state layer.
    ''' </para>
    '''
    ''' <para><b>THEME WARNING:</b></para>
    ''' <para>
    ''' This is a determined secondary-frame read. Do not recover lost
    ''' CardSecondaryFrame DNA by inventing local BorderInner, BorderOuter, or
    ''' HairlineColor fallbacks here.
    ''' </para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCardSecondaryFrameBorderResolver

        ''' <summary>
        ''' Shared members only; no instances.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Resolve(
            ctx As JalriRexContext,
            Optional strength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level6
        ) As DRAVOLIOSurfaceFrameBorderSpec

            ' Used only when the context, theme or foundation surface is missing; the theme branch
            ' below overwrites all four colours.
            Dim outer As SkiaSharp.SKColor = New SkiaSharp.SKColor(255, 255, 255, 58)
            Dim inner As SkiaSharp.SKColor = New SkiaSharp.SKColor(255, 255, 255, 32)
            Dim hairline As SkiaSharp.SKColor = New SkiaSharp.SKColor(255, 255, 255, 62)
            Dim glow As SkiaSharp.SKColor = New SkiaSharp.SKColor(255, 255, 255, 12)
            If ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing AndAlso DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface IsNot Nothing Then
                Dim surface As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface

                Dim accent As SkiaSharp.SKColor = surface.BorderOuter
                ' Without a Brand the accent stays BorderOuter, so the outer mix below blends
                ' BorderOuter with itself.
                If DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Brand IsNot Nothing Then accent = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Brand.BrandHighlight
                outer = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, accent, 0.1F), 72.0F)
                inner = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderInner, SkiaSharp.SKColors.White, 0.34F), 42.0F)
                hairline = ColorMath.WithAlpha(ColorMath.Mix(ColorMath.Mix(surface.BorderInner, SkiaSharp.SKColors.White, 0.42F), accent, 0.08F), 64.0F)
                glow = ColorMath.WithAlpha(ColorMath.Mix(surface.BackgroundColdTint, accent, 0.16F), 22.0F)
            End If

            ' The palette still goes through BuildBorder's strength table. Level6 has no case
            ' there and takes its Case Else row, so these colours are scaled again by that row's
            ' multipliers.
            Return DRAVOLIOSurfaceFrameFactory.BuildBorder(
                New DRAVOLIOSurfaceFrameBorderPalette() With {
            .OuterColor = outer,
            .InnerColor = inner,
            .HairlineColor = hairline,
            .GlowColor = glow},
                strength)
        End Function

    End Class

End Namespace
