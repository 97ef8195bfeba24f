' Builds the color set for card surfaces from the most specific theme source available. When a
' cards theme is present it wins, and its secondary or default palette is chosen by visual style.
' Otherwise colors come from the foundation surface theme, and with neither, fixed defaults from
' ZenleNor.Values are used. In both non-cards paths the accent tint is transparent with zero
' weights, and sheen, inner shade and noise use fixed values.
Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOCardSurfaceVisualPaletteResolver
        ' =========================================================
        ' КОНСТРУКТОР
        ' =========================================================
        Private Sub New()
        End Sub

        ' =========================================================
        ' ПУБЛИЧНЫЕ ТОЧКИ ВХОДА
        ' =========================================================
        Friend Shared Function Resolve(ctx As ZenleNor.Theming.JalriRexContext,
                                       visualStyle As ZenleNor.Theming.DRAVOLIOCardVisualStyle) As DRAVOLIOCardSurfaceVisualPalette

            ' A fresh palette. On the cards path, TryGetAppPalette replaces it through ByRef;
            ' otherwise its fields are filled below.
            Dim pal As New DRAVOLIOCardSurfaceVisualPalette()

            If TryGetAppPalette(ctx, visualStyle, pal) Then
                Return pal
            End If

            Dim themeSurface As ZenleNor.Theming.IMASFoundationSurfaceTheme = Nothing

            If ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing Then
                themeSurface = ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface
            End If

            ' This fallback applies when there is no theme or foundation surface. It uses the
            ' default surface gradient, ink and white borders, and reuses the default top color as
            ' the cold tint.
            If themeSurface Is Nothing Then
                pal.SurfaceTop = ZenleNor.Values.Color.Surfaces.Type.Default.SurfaceTop
                pal.SurfaceMid = ZenleNor.Values.Color.Surfaces.Type.Default.SurfaceMid
                pal.SurfaceBot = ZenleNor.Values.Color.Surfaces.Type.Default.SurfaceBot

                pal.BorderOuter = ZenleNor.Values.ColorMath.WithAlpha(ZenleNor.Values.Color.Core.Ink, 52.0F)
                pal.BorderInner = ZenleNor.Values.ColorMath.WithAlpha(SkiaSharp.SKColors.White, 36.0F)

                ' The sheen alpha is 30 here, versus 28 on the foundation path below.
                pal.Sheen = SkiaSharp.SKColors.White.WithAlpha(30)
                pal.InnerShade = ZenleNor.Values.ColorMath.WithAlpha(SkiaSharp.SKColors.Black, 18.0F)
                pal.NoiseTint = SkiaSharp.SKColors.White.WithAlpha(10)

                pal.ColdTint = ZenleNor.Values.Color.Surfaces.Type.Default.SurfaceTop

                pal.AccentTint = SkiaSharp.SKColors.Transparent
                pal.AccentTopT = 0.0F
                pal.AccentMidT = 0.0F
                pal.AccentBotT = 0.0F

                Return pal
            End If

            pal.SurfaceTop = themeSurface.SurfaceTop
            pal.SurfaceMid = themeSurface.SurfaceMid
            pal.SurfaceBot = themeSurface.SurfaceBot

            ' A fully transparent theme border counts as unset and is replaced by the same ink or
            ' white default used in the fallback above.
            pal.BorderOuter = If(themeSurface.BorderOuter.Alpha = 0, ZenleNor.Values.ColorMath.WithAlpha(ZenleNor.Values.Color.Core.Ink, 52.0F), themeSurface.BorderOuter)
            pal.BorderInner = If(themeSurface.BorderInner.Alpha = 0, ZenleNor.Values.ColorMath.WithAlpha(SkiaSharp.SKColors.White, 36.0F), themeSurface.BorderInner)

            pal.Sheen = SkiaSharp.SKColors.White.WithAlpha(28)
            pal.InnerShade = ZenleNor.Values.ColorMath.WithAlpha(SkiaSharp.SKColors.Black, 18.0F)
            pal.NoiseTint = SkiaSharp.SKColors.White.WithAlpha(10)

            pal.ColdTint = themeSurface.BackgroundColdTint

            ' Accent blending is switched off: the tint is transparent and all three weights are
            ' zero.
            pal.AccentTint = SkiaSharp.SKColors.Transparent
            pal.AccentTopT = 0.0F
            pal.AccentMidT = 0.0F
            pal.AccentBotT = 0.0F

            Return pal
        End Function

        ' =========================================================
        ' ПЫТАЕТСЯ ВЫБРАТЬ АПП-ПАЛИТРУ ДЛЯ VisualStyle
        ' =========================================================
        Private Shared Function TryGetAppPalette(ctx As ZenleNor.Theming.JalriRexContext,
                                                 visualStyle As ZenleNor.Theming.DRAVOLIOCardVisualStyle,
                                                 ByRef outPal As DRAVOLIOCardSurfaceVisualPalette) As Boolean

            ' Returns False and leaves outPal untouched when there is no context or cards theme.
            ' Any cards theme counts as success, and its palette is copied field by field.
            If ctx Is Nothing Then Return False

            Dim cards As ZenleNor.Theming.IMASCardsTheme = ctx.CardsTheme
            If cards Is Nothing Then Return False

            Dim v As ZenleNor.Theming.DRAVOLIOCardsVisualSet = cards.Visuals
            ' Only Secondary selects SecondaryPalette; every other style uses DefaultPalette.
            Dim p As ZenleNor.Theming.CardVisualPalette = If(
                visualStyle = ZenleNor.Theming.DRAVOLIOCardVisualStyle.Secondary,
                v.SecondaryPalette,
                v.DefaultPalette)

            outPal = New DRAVOLIOCardSurfaceVisualPalette() With {
                .SurfaceTop = p.SurfaceTop,
                .SurfaceMid = p.SurfaceMid,
                .SurfaceBot = p.SurfaceBot,
                .Sheen = p.Sheen,
                .InnerShade = p.InnerShade,
                .NoiseTint = p.NoiseTint,
                .BorderOuter = p.BorderOuter,
                .BorderInner = p.BorderInner,
                .ColdTint = p.ColdTint,
                .AccentTint = p.AccentTint,
                .AccentTopT = p.AccentTopT,
                .AccentMidT = p.AccentMidT,
                .AccentBotT = p.AccentBotT
            }

            Return True
        End Function

    End Class
End Namespace
