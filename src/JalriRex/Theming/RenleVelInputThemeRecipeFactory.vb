' Builds the input-control theme recipe from a theme foundation. After checking that the
' foundation and its brand, neutrals, semantics, text colors, interaction and surface parts exist,
' it derives surface, border, text and state themes. It then builds the search, password and
' numeric themes partly from properties of the text and border themes just made, and returns all
' seven as one InputThemeRecipe. That reuse fixes the order: textTheme and borderTheme must exist
' before the three variant themes read them.
Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelInputThemeRecipeFactory
    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As InputThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand As IBrandTheme = foundation.Brand
        Dim neutrals As INeutralTheme = foundation.Neutrals
        Dim semantics As ISemanticTheme = foundation.Semantics
        Dim textColors As ITextColorTheme = foundation.TextColors
        Dim interaction As IInteractionTheme = foundation.Interaction
        Dim surface As IAcrylicSurfaceTheme = foundation.Surface
        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If
        If neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If
        If semantics Is Nothing Then
            Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
        End If
        If textColors Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If
        If interaction Is Nothing Then
            Throw New InvalidOperationException("Foundation.Interaction is Nothing.")
        End If
        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        ' Every surface color starts from the acrylic SurfaceMid. The focused, error and read-only
        ' shadows then build on normalInnerShadow, canvasBase and sunken, so those three lines
        ' must come first.
        Dim normalInnerShadow As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceMid, SkiaSharp.SKColors.White, 0.08F)
        Dim canvasBase As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceMid, neutrals.Surface0, 0.26F)
        Dim sunken As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceMid, neutrals.Surface1, 0.08F)
        Dim disabledWash As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.MaterialWash, brand.BrandSilverSoft, 0.18F)
        Dim focusedInnerShadow As SkiaSharp.SKColor = Values.ColorMath.Mix(normalInnerShadow, neutrals.MetallicSoft, 0.42F)
        Dim errorInnerShadow As SkiaSharp.SKColor = Values.ColorMath.Mix(canvasBase, neutrals.MetallicSoft, 0.48F)
        Dim readOnlyInnerShadow As SkiaSharp.SKColor = Values.ColorMath.Mix(sunken, neutrals.Surface1, 0.36F)

        Dim surfaceTheme As New InputSurfaceTheme(
            normalInnerShadow,
            canvasBase,
            sunken,
            disabledWash,
            focusedInnerShadow,
            errorInnerShadow,
            readOnlyInnerShadow)

        ' Only the first of the six border colors gets an explicit alpha (210); the rest come
        ' straight from Mix, the third starting from pure white and the last from
        ' BrandPrimaryStrong.
        Dim borderTheme As New InputBorderTheme(
            Values.ColorMath.WithAlpha(neutrals.BorderSubtle, 210F),
            Values.ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.16F),
            Values.ColorMath.Mix(SkiaSharp.SKColors.White, brand.BrandHighlight, 0.12F),
            Values.ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilverSoft, 0.28F),
            Values.ColorMath.Mix(neutrals.BorderSubtle, neutrals.MetallicSoft, 0.34F),
            Values.ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.1F))

        ' Normal and disabled text pass through from the foundation. The third color is the only
        ' use of semantics, mixing muted text toward semantics.Muted with weight 0.2.
        Dim textTheme As New InputTextTheme(
            textColors.PrimaryText,
            textColors.DisabledText,
            Values.ColorMath.Mix(textColors.MutedText, semantics.Muted, 0.2F),
            Values.ColorMath.Mix(textColors.SecondaryText, textColors.PrimaryText, 0.18F))

        ' Each of the three MelneZaThemeState entries pairs InteractionThemeLayer.None with a
        ' layer created with True. That layer's color is the hover, pressed or focused ring color
        ' mixed with a brand or neutral color. The fourth argument is a single layer mixed from
        ' neutral colors.
        Dim stateTheme As New InputStateTheme(
            New MelneZaThemeState(
                InteractionThemeLayer.None,
                New InteractionThemeLayer(
                    True,
                    Values.ColorMath.Mix(interaction.Hover.Ring.Color, brand.BrandHighlight, 0.08F))),
            New MelneZaThemeState(
                InteractionThemeLayer.None,
                New InteractionThemeLayer(
                    True,
                    Values.ColorMath.Mix(interaction.Pressed.Ring.Color, neutrals.BorderStrong, 0.18F))),
            New MelneZaThemeState(
                InteractionThemeLayer.None,
                New InteractionThemeLayer(
                    True,
                    Values.ColorMath.Mix(interaction.Focused.Ring.Color, brand.BrandPrimaryStrong, 0.06F))),
            New InteractionThemeLayer(
                True,
                Values.ColorMath.Mix(neutrals.Surface1, neutrals.MetallicSoft, 0.34F)))

        ' Search reuses textTheme's placeholder and disabled colors, so changing those in
        ' textTheme changes search too.
        Dim searchTheme As New InputSearchTheme(
            textTheme.Placeholder,
            textTheme.Disabled)

        ' Password and numeric share the same first color (InnerHighlight at alpha 96) and differ
        ' in the alpha given to textTheme.Normal: 178 and 226 for password, 214 for numeric.
        Dim passwordTheme As New InputPasswordTheme(
            Values.ColorMath.WithAlpha(borderTheme.InnerHighlight, 96F),
            Values.ColorMath.WithAlpha(textTheme.Normal, 178F),
            Values.ColorMath.WithAlpha(textTheme.Normal, 226F),
            textTheme.Disabled)

        Dim numericTheme As New InputNumericTheme(
            Values.ColorMath.WithAlpha(borderTheme.InnerHighlight, 96F),
            Values.ColorMath.WithAlpha(textTheme.Normal, 214F),
            textTheme.Disabled)

        Return New InputThemeRecipe(
            surfaceTheme,
            borderTheme,
            textTheme,
            stateTheme,
            searchTheme,
            passwordTheme,
            numericTheme)
    End Function
End Class
End Namespace
