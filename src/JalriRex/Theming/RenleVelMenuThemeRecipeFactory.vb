' Builds the menu theme recipe from a theme foundation in three stages, menu surface, menu item
' surface and menu item text, returned together as a MenuThemeRecipe. Each derived color is a Mix
' or MixLinear of two colors followed by a small Desaturate: the surface stage uses Mix, and the
' item and text stages use MixLinear. Several later surface colors are built from earlier locals
' (innerBorder, surfaceMid, surfaceBot, shadowBase, surfaceTop), so the order of those lines
' matters.
Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelMenuThemeRecipeFactory
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null foundation throws ArgumentNullException. A null Brand, Neutrals, TextColors or
    ''' Surface throws InvalidOperationException before any color is derived.
    ''' </summary>
    Public Shared Function Create(foundation As IThemeFoundation) As MenuThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand As IBrandTheme = foundation.Brand
        Dim neutrals As INeutralTheme = foundation.Neutrals
        Dim textColors As ITextColorTheme = foundation.TextColors
        Dim surface As IAcrylicSurfaceTheme = foundation.Surface
        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If
        If neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If
        If textColors Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If
        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        Dim surfaceTop As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.1F), 0.045F)
        Dim surfaceMid As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.08F), 0.055F)
        Dim surfaceBot As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(surface.SurfaceBot, neutrals.Surface1, 0.06F), 0.065F)
        ' outerBorder, innerBorder and separator get their alphas (138, 72, 112) after
        ' desaturating. innerBorder is then reused by highlightGlow, ambientInnerGlow,
        ' ambientGlowTop and depthHaze, so those start from the alpha-72 color.
        Dim outerBorder As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(Values.ColorMath.Desaturate(Values.ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.4F), 0.025F), 138F)
        Dim innerBorder As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(Values.ColorMath.Desaturate(Values.ColorMath.Mix(surface.BorderInner, SkiaSharp.SKColors.White, 0.16F), 0.02F), 72F)
        Dim separator As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(Values.ColorMath.Desaturate(Values.ColorMath.Mix(neutrals.BorderDefault, surface.BorderInner, 0.12F), 0.06F), 112F)
        Dim shadowBase As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(surface.ShadowBase, neutrals.BorderStrong, 0.05F), 0.06F)
        Dim highlightGlow As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(innerBorder, SkiaSharp.SKColors.White, 0.12F), 0.04F)
        ' From here each color combines two locals from above rather than foundation values.
        ' materialWash comes from surfaceMid and surfaceBot; depthGlow and ambientGlow from
        ' shadowBase and surfaceBot at weights 0.24 and 0.32; depthHaze and depthHazeBot from
        ' innerBorder or surfaceBot with shadowBase.
        Dim materialWash As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(surfaceMid, surfaceBot, 0.24F), 0.045F)
        Dim depthGlow As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(shadowBase, surfaceBot, 0.24F), 0.045F)
        Dim ambientGlow As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(shadowBase, surfaceBot, 0.32F), 0.045F)
        Dim ambientInnerGlow As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(innerBorder, SkiaSharp.SKColors.White, 0.04F), 0.04F)
        Dim ambientGlowTop As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(surfaceTop, innerBorder, 0.12F), 0.04F)
        Dim depthHaze As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(innerBorder, shadowBase, 0.24F), 0.045F)
        Dim depthHazeBot As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.Mix(surfaceBot, shadowBase, 0.28F), 0.045F)
        ' After the first eight colors the constructor takes pairs, each glow or haze color
        ' followed by an integer: 18 after highlightGlow, 13 after materialWash, through 9 after
        ' depthHazeBot. Inserting a color therefore means inserting its integer too.
        Dim menuSurfaceTheme As New MenuSurfaceTheme(
            surfaceTop,
            surfaceMid,
            surfaceBot,
            outerBorder,
            innerBorder,
            separator,
            shadowBase,
            highlightGlow,
            18,
            materialWash,
            13,
            depthGlow,
            10,
            ambientGlow,
            17,
            ambientInnerGlow,
            9,
            ambientGlowTop,
            5,
            depthHaze,
            18,
            depthHazeBot,
            9)
        ' separatorSoft and separatorStrong both start from white, mixed toward MetallicSoft by
        ' 0.08 and 0.04.
        Dim transparentFill As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.MixLinear(neutrals.MetallicSoft, SkiaSharp.SKColors.White, 0.12F), 0.05F)
        Dim activeFill As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.MixLinear(neutrals.Surface0, neutrals.Surface1, 0.36F), 0.08F)
        Dim activeBorder As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(Values.ColorMath.Desaturate(Values.ColorMath.MixLinear(neutrals.BorderSubtle, neutrals.MetallicEdge, 0.14F), 0.08F), 56F)
        Dim separatorSoft As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.MixLinear(SkiaSharp.SKColors.White, neutrals.MetallicSoft, 0.08F), 0.05F)
        Dim separatorStrong As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.MixLinear(SkiaSharp.SKColors.White, neutrals.MetallicSoft, 0.04F), 0.04F)
        ' Each separator color is followed by a byte (4 and 7), and the three trailing Single
        ' values 0.22, 0.06 and 0.86 are passed as given.
        Dim menuItemSurfaceTheme As New MenuItemSurfaceTheme(
            transparentFill,
            activeFill,
            activeBorder,
            separatorSoft,
            CByte(4),
            separatorStrong,
            CByte(7),
            0.22F,
            0.06F,
            0.86F)
        ' Primary and shortcut text are shifted slightly and desaturated, while both disabled
        ' slots take textColors.DisabledText unchanged.
        Dim textPrimary As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.MixLinear(textColors.PrimaryText, neutrals.BorderStrong, 0.08F), 0.04F)
        Dim textDisabled As SkiaSharp.SKColor = textColors.DisabledText
        Dim textShortcut As SkiaSharp.SKColor = Values.ColorMath.Desaturate(Values.ColorMath.MixLinear(textColors.SecondaryText, brand.BrandSilver, 0.03F), 0.05F)
        Dim textShortcutDisabled As SkiaSharp.SKColor = textColors.DisabledText
        Dim menuItemTextTheme As New MenuItemTextTheme(
            textPrimary,
            textDisabled,
            textShortcut,
            textShortcutDisabled)

        Return New MenuThemeRecipe(
            menuSurfaceTheme,
            menuItemSurfaceTheme,
            menuItemTextTheme)
    End Function
End Class
End Namespace
