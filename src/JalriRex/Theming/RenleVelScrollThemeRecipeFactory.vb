' Builds the scroll bar recipe from the foundation's acrylic surface colours alone. Channel and
' cap colours are surface tones mixed with white. The thumb's base, shadow and border are surface
' mixes, and its four further colours are tinted from those three with fixed parsed colours.
Imports SkiaSharp
Imports JalriRex.Values
Imports JalriRex.Scroll.Theming

Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelScrollThemeRecipeFactory

    ''' <summary>
    ''' Only Surface is read, so it is the only foundation part checked after the null argument.
    ''' </summary>
    Public Shared Function Create(foundation As IThemeFoundation) As JalriRex.Scroll.Theming.ScrollThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim surface As IAcrylicSurfaceTheme = foundation.Surface

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        Dim channelTheme As New ScrollChannelTheme(
            ColorMath.Mix(surface.SurfaceTop, SKColors.White, 0.08F),
            ColorMath.Mix(surface.SurfaceMid, SKColors.White, 0.06F),
            ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.35F))

        Dim capTheme As New ScrollCapTheme(
            ColorMath.Mix(surface.SurfaceTop, SKColors.White, 0.16F),
            ColorMath.Mix(surface.SurfaceBot, SKColors.White, 0.1F))

        Dim thumbBase As SKColor = ColorMath.Mix(surface.SurfaceMid, surface.BorderOuter, 0.18F)
        Dim thumbShadow As SKColor = ColorMath.Mix(surface.SurfaceBot, surface.BorderOuter, 0.22F)
        ' thumbBorder is mixed with black. It and the two lines above must stay ahead of
        ' thumbTheme, whose last four colours are built from them.
        Dim thumbBorder As SKColor = ColorMath.Mix(surface.BorderOuter, SKColors.Black, 0.2F)
        ' These four colours are parsed from fixed hex strings and are the same for every
        ' foundation, so only the thumb's base colours follow the theme.
        Dim whiteSoft As SKColor = SKColor.Parse("#CFE2F6")
        Dim lightBlue As SKColor = SKColor.Parse("#7FA8D6")
        Dim paleSky As SKColor = SKColor.Parse("#A9CCEE")
        Dim midBlue As SKColor = SKColor.Parse("#5F8FC4")

        Dim thumbTheme As New ScrollThumbTheme(
            thumbBase,
            thumbShadow,
            thumbBorder,
            ColorMath.Mix(thumbBase, whiteSoft, 0.35F),
            ColorMath.Mix(thumbBorder, lightBlue, 0.28F),
            ColorMath.Mix(thumbShadow, paleSky, 0.38F),
            ColorMath.Mix(thumbBorder, midBlue, 0.32F))

        ' The two integer metrics are fixed and do not depend on the foundation.
        Dim metricsTheme As New ScrollMetricsTheme(44,
                                                   48)

        Return New ScrollThemeRecipe(channelTheme, capTheme, thumbTheme, metricsTheme)
    End Function

End Class
End Namespace
