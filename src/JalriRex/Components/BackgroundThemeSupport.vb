' Shared static helpers for the background painters: resolving the background theme, copying a
' chosen palette into a value struct, clamping to 0..1 and comparing floats within a tolerance.
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components

    Friend NotInheritable Class BackgroundThemeSupport
        ''' <summary>
        ''' Private constructor, so the class cannot be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function ResolveBackgroundTheme(ctx As ThemeContext) As IBackgroundTheme

            ' A null context throws here. Callers that must stay silent check for null first.
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            If ctx.Theme Is Nothing Then Throw New InvalidOperationException("ThemeContext.Theme is Nothing.")
            If ctx.Theme.Background Is Nothing Then Throw New InvalidOperationException("Current app theme does not provide Background theme.")

            Return ctx.Theme.Background
        End Function

        Friend Shared Function GetPalette(ctx As ThemeContext, palette As DRAVOLIOBackgroundPalette) As BgPalette
            Dim bg = ResolveBackgroundTheme(ctx)
            ' Any palette value other than Secondary selects the default palette.
            Dim pal As IBackgroundPaletteTheme = If(palette = DRAVOLIOBackgroundPalette.Secondary, bg.Secondary, bg.Default)

            Return New BgPalette With {.BaseBg = pal.BaseBg, .ColdTint = pal.ColdTint, .WashBase = pal.WashBase, .VignetteBase = pal.VignetteBase}
        End Function

        Friend Shared Function Clamp01(v As Single) As Single
            ' NaN and infinities map to 0. Example: 1.7 gives 1 and −0.3 gives 0.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        Friend Shared Function NearlyEqual(a As Single, b As Single, Optional eps As Single = 0.0001F) As Boolean
            ' NaN is never equal to anything, which is why NaN sentinels force the first rebuild.
            ' Example: 0.5 vs 0.50005 is equal at the default tolerance.
            If Single.IsNaN(a) OrElse Single.IsNaN(b) Then Return False
            Return Math.Abs(a - b) <= eps
        End Function

        ''' <summary>
        ''' A snapshot copy of the four palette colors.
        ''' </summary>
        Friend Structure BgPalette
            Public BaseBg As SKColor
            Public ColdTint As SKColor
            Public WashBase As SKColor
            Public VignetteBase As SKColor
        End Structure
    End Class
End Namespace
