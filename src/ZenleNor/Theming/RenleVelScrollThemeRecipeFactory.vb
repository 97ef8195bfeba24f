' Builds the scroll bar recipe from the foundation's surface colors alone. Channel, cap and thumb
' colors are surface tones blended toward white, black or the outer border. The thumb's hover and
' pressed colors blend those themed tones with fixed hex accents. Only Surface is checked, because
' it is the only sub-theme read.
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
Friend NotInheritable Class RenleVelScrollThemeRecipeFactory
    ''' <summary>
    ''' Create is shared and keeps no state; each call builds the four sub-themes in one pass.
    ''' </summary>
    Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As Scroll.Theming.ScrollThemeRecipe

        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        ' ---------------------------------------------------------
        ' Scroll channel
        ' ---------------------------------------------------------
        Dim channelTop As SKColor = ColorMath.Mix(surface.SurfaceTop, SKColors.White, 0.08F)
        ' Channel stops are the surface stops lightened toward white, slightly less at mid (0.06)
        ' than at top (0.08).
        Dim channelMid As SKColor = ColorMath.Mix(surface.SurfaceMid, SKColors.White, 0.06F)
        ' The channel border blends the outer and inner surface borders at 0.35.
        Dim channelBorder As SKColor = ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.35F)

        Dim channel As Scroll.Theming.DRAVOLIOScrollChannelTheme =
            New Scroll.Theming.DRAVOLIOScrollChannelTheme(
                channelTop,
                channelMid,
                channelBorder
            )

        ' ---------------------------------------------------------
        ' Scroll cap
        ' ---------------------------------------------------------
        Dim capTop As SKColor = ColorMath.Mix(surface.SurfaceTop, SKColors.White, 0.16F)
        ' The cap is lightened more than the channel: its top uses 0.16, against 0.08 for the
        ' channel top.
        Dim capBottom As SKColor = ColorMath.Mix(surface.SurfaceBot, SKColors.White, 0.1F)

        Dim cap As Scroll.Theming.DRAVOLIOScrollCapTheme =
            New Scroll.Theming.DRAVOLIOScrollCapTheme(
                capTop,
                capBottom
            )

        ' ---------------------------------------------------------
        ' Scroll thumb
        ' ---------------------------------------------------------
        Dim thumbTop As SKColor = ColorMath.Mix(surface.SurfaceMid, surface.BorderOuter, 0.18F)
        Dim thumbBottom As SKColor = ColorMath.Mix(surface.SurfaceBot, surface.BorderOuter, 0.22F)
        ' The outer surface border is pushed toward black by 0.2. The result also seeds both the
        ' hover and pressed bottom colors below.
        Dim thumbBorder As SKColor = ColorMath.Mix(surface.BorderOuter, SKColors.Black, 0.2F)

        ' These hex accents are never used directly; each one is blended into a theme-derived
        ' thumb color below.
        Dim thumbHoverTop As SKColor = SKColor.Parse("#CFE2F6")
        Dim thumbHoverBottom As SKColor = SKColor.Parse("#7FA8D6")

        Dim thumbPressedTop As SKColor = SKColor.Parse("#A9CCEE")
        Dim thumbPressedBottom As SKColor = SKColor.Parse("#5F8FC4")

        Dim thumbHoverTopByTheme As SKColor = ColorMath.Mix(thumbTop, thumbHoverTop, 0.35F)
        ' Hover top starts from thumbTop, but hover bottom starts from thumbBorder and pressed top
        ' from thumbBottom. The hover and pressed states therefore rest on different bases.
        Dim thumbHoverBottomByTheme As SKColor = ColorMath.Mix(thumbBorder, thumbHoverBottom, 0.28F)

        Dim thumbPressedTopByTheme As SKColor = ColorMath.Mix(thumbBottom, thumbPressedTop, 0.38F)
        Dim thumbPressedBottomByTheme As SKColor = ColorMath.Mix(thumbBorder, thumbPressedBottom, 0.32F)

        Dim thumb As Scroll.Theming.DRAVOLIOScrollThumbTheme =
            New Scroll.Theming.DRAVOLIOScrollThumbTheme(
                thumbTop,
                thumbBottom,
                thumbBorder,
                thumbHoverTopByTheme,
                thumbHoverBottomByTheme,
                thumbPressedTopByTheme,
                thumbPressedBottomByTheme
            )

        ' ---------------------------------------------------------
        ' Scroll metrics
        ' ---------------------------------------------------------
        Dim metrics As Scroll.Theming.DRAVOLIOScrollMetricsTheme =
            New Scroll.Theming.DRAVOLIOScrollMetricsTheme(
                44,
                48
            )

        ' The recipe takes channel, cap, thumb and metrics in that order; the metrics are the
        ' integers 44 and 48.
        Return New Scroll.Theming.ScrollThemeRecipe(
            channel,
            cap,
            thumb,
            metrics
        )

    End Function

End Class
End Namespace
