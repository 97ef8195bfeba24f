' Derives a complete menu theme recipe from one foundation. It first checks the foundation and its
' brand, neutral, text and surface sub-themes. It then builds menu surface, item surface and item
' text sub-themes from blended and desaturated foundation colors, and returns them in a
' MenuThemeRecipe. Nothing is cached, so each call computes fresh colors from what the foundation
' returns. Later colors are built from earlier locals, so the declarations must stay in dependency
' order.
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
Friend NotInheritable Class RenleVelMenuThemeRecipeFactory
    ''' <summary>
    ''' The private constructor prevents instances, so the class is reached through the shared
    ''' Create method.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function Create(
        ByVal foundation As IJalriRexFoundation) As MenuThemeRecipe

        ' A missing foundation is an argument error. A missing sub-theme below raises
        ' InvalidOperationException instead, naming the property that was Nothing.
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        ' Each sub-theme property is read once here, and these locals are used for every color
        ' below.
        Dim brand As IMASBrandTheme = foundation.Brand
        Dim neutrals As IMASNeutralTheme = foundation.Neutrals
        Dim texts As IMASTextColorTheme = foundation.TextColors
        Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

        ' All four sub-themes are checked before any color work, so a partly built recipe is never
        ' returned.
        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If

        If neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If

        If texts Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        ' Each gradient stop starts from the matching surface stop, blends in a small share of a
        ' brand or neutral tone, and is then desaturated. The desaturation grows from 0.045 at the
        ' top to 0.065 at the bottom.
        Dim menuTop As SKColor = ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.1F), 0.045F)
        Dim menuMid As SKColor = ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.08F), 0.055F)
        Dim menuBot As SKColor = ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceBot, neutrals.Surface1, 0.06F), 0.065F)

        ' Borders get fixed alpha bytes after blending: 138 is about 54% of 255, 72 about 28% and
        ' 112 about 44%.
        Dim borderOuter As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.4F), 0.025F), 138)
        Dim borderInner As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.BorderInner, SKColors.White, 0.16F), 0.02F), 72)
        Dim borderGloss As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(neutrals.BorderDefault, surface.BorderInner, 0.12F), 0.06F), 112)
        Dim shadowColor As SKColor = ColorMath.Desaturate(ColorMath.Mix(surface.ShadowBase, neutrals.BorderStrong, 0.05F), 0.06F)
        ' Built from borderInner, so this line must stay after the border lines.
        Dim itemHoverGlow As SKColor = ColorMath.Desaturate(ColorMath.Mix(borderInner, SKColors.White, 0.12F), 0.04F)

        ' Hover colors derive from the menu stops and shadowColor above, so changing those stops
        ' also moves the hover state.
        Dim sharedHoverFill As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuMid, menuBot, 0.24F), 0.045F)
        Dim sharedHoverStroke As SKColor = ColorMath.Desaturate(ColorMath.Mix(shadowColor, menuBot, 0.24F), 0.045F)
        Dim sharedHoverShadow As SKColor = ColorMath.Desaturate(ColorMath.Mix(shadowColor, menuBot, 0.32F), 0.045F)

        ' Pressed colors reuse borderInner, menuTop, menuBot and shadowColor, which ties the
        ' pressed look to the surface and border choices.
        Dim sharedPressedFill As SKColor = ColorMath.Desaturate(ColorMath.Mix(borderInner, SKColors.White, 0.04F), 0.04F)
        Dim sharedPressedStroke As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuTop, borderInner, 0.12F), 0.04F)
        Dim sharedPressedShadow As SKColor = ColorMath.Desaturate(ColorMath.Mix(borderInner, shadowColor, 0.24F), 0.045F)
        Dim sharedPressedHighlight As SKColor = ColorMath.Desaturate(ColorMath.Mix(menuBot, shadowColor, 0.28F), 0.045F)

        ' Arguments are positional. After the eight base colors, integers alternate with the hover
        ' and pressed colors, starting with 18 and ending with 9. The constructor defines what
        ' each integer means.
        Dim menuSurfaceTheme As DRAVOLIOMenuSurfaceTheme = New DRAVOLIOMenuSurfaceTheme(
            menuTop,
            menuMid,
            menuBot,
            borderOuter,
            borderInner,
            borderGloss,
            shadowColor,
            itemHoverGlow,
            18,
            sharedHoverFill,
            13,
            sharedHoverStroke,
            10,
            sharedHoverShadow,
            17,
            sharedPressedFill,
            9,
            sharedPressedStroke,
            5,
            sharedPressedShadow,
            18,
            sharedPressedHighlight,
            9)

        ' Item surface colors use MixLinear instead of Mix and draw on the neutral palette and
        ' white rather than the surface stops.
        Dim itemTopTint As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(neutrals.MetallicSoft, SKColors.White, 0.12F), 0.05F)
        Dim itemBottomTint As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(neutrals.Surface0, neutrals.Surface1, 0.36F), 0.08F)
        Dim itemDividerColor As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.MixLinear(neutrals.BorderSubtle, neutrals.MetallicEdge, 0.14F), 0.08F), 56)
        Dim itemGuideColor As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(SKColors.White, neutrals.MetallicSoft, 0.08F), 0.05F)
        Dim itemContentLine As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(SKColors.White, neutrals.MetallicSoft, 0.04F), 0.04F)

        ' The two CByte values and three Single factors are passed as they stand, and their order
        ' must match the constructor's parameters.
        Dim menuItemSurfaceTheme As DRAVOLIOMenuItemSurfaceTheme = New DRAVOLIOMenuItemSurfaceTheme(
            itemTopTint,
            itemBottomTint,
            itemDividerColor,
            itemGuideColor,
            CByte(4),
            itemContentLine,
            CByte(7),
            0.22F,
            0.06F,
            0.86F)

        Dim primaryTextColor As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(texts.PrimaryText, neutrals.BorderStrong, 0.08F), 0.04F)
        ' Both disabled slots take texts.DisabledText unchanged, so primary and secondary labels
        ' share one disabled color while the enabled colors are blended.
        Dim disabledTextColor As SKColor = texts.DisabledText
        Dim secondaryTextColor As SKColor = ColorMath.Desaturate(ColorMath.MixLinear(texts.SecondaryText, brand.BrandSilver, 0.03F), 0.05F)
        Dim disabledSecondaryTextColor As SKColor = texts.DisabledText

        Dim menuItemTextTheme As DRAVOLIOMenuItemTextTheme = New DRAVOLIOMenuItemTextTheme(
            primaryTextColor,
            disabledTextColor,
            secondaryTextColor,
            disabledSecondaryTextColor)

        Return New MenuThemeRecipe(menuSurfaceTheme, menuItemSurfaceTheme, menuItemTextTheme)
    End Function
End Class
End Namespace
