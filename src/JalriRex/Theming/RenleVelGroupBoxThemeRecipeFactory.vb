' Builds a group-box theme recipe from a theme foundation. After checking the foundation and its
' brand, neutral, text and surface parts, it assembles surface, title plate, text and separator
' themes into one GroupBoxThemeRecipe. The title plate holds three visuals from
' BuildTitlePlateVisual, each drawn from the same acrylic surface colors with its own alphas and
' mix weights, and each carrying an enabled and a disabled variant. Every call rebuilds the recipe
' from the foundation.
Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelGroupBoxThemeRecipeFactory
    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As GroupBoxThemeRecipe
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

        ' The three surface colors come straight from the acrylic surface theme with no mixing,
        ' and 0.74F is passed as given.
        Dim surfaceTheme As New GroupBoxSurfaceTheme(
            surface.SurfaceTop,
            surface.SurfaceMid,
            surface.SurfaceBot,
            0.74F)

        ' The calls pass strength 0, 1 and 2 with alphas that rise in step: enabled shadow 10, 18,
        ' 24; enabled outer 82, 120, 142; enabled inner 42, 62, 78. Each disabled alpha is lower
        ' than its enabled one. The top-to-mid weight falls 0.28, 0.22, 0.18 while the white and
        ' cold weights rise.
        Dim titlePlate As New GroupBoxTitlePlateTheme(
            BuildTitlePlateVisual(
                surface,
                0,
                10,
                5,
                82,
                40,
                42,
                20,
                0.0F,
                0.28F,
                0.05F),
            BuildTitlePlateVisual(
                surface,
                1,
                18,
                8,
                120,
                60,
                62,
                28,
                0.04F,
                0.22F,
                0.08F),
            BuildTitlePlateVisual(
                surface,
                2,
                24,
                10,
                142,
                68,
                78,
                34,
                0.08F,
                0.18F,
                0.12F))

        Dim text As New GroupBoxTextTheme(
            Values.ColorMath.WithAlpha(textColors.PrimaryText, 245.0F),
            Values.ColorMath.WithAlpha(textColors.DisabledText, 140.0F))

        ' The second alpha is CByte(Math.Max(4, 9)), which always evaluates to 9, half the first
        ' separator alpha of 18.
        Dim separator As New GroupBoxSeparatorTheme(
            Values.ColorMath.WithAlpha(surface.BorderOuter, CByte(18)),
            Values.ColorMath.WithAlpha(surface.BorderOuter, CByte(Math.Max(4, 9))))

        Return New GroupBoxThemeRecipe(surfaceTheme, titlePlate, text, separator)
    End Function

    ''' <summary>
    ''' Blends the top and bottom colors once, then gives each an enabled and a disabled alpha, so
    ''' both states share the same blend and differ only in alpha. Shadow and borders reuse the
    ''' surface colors with the caller's alphas.
    ''' </summary>
    Private Shared Function BuildTitlePlateVisual(
        surface As IAcrylicSurfaceTheme,
        strength As Integer,
        enabledShadowAlpha As Byte,
        disabledShadowAlpha As Byte,
        enabledOuterAlpha As Byte,
        disabledOuterAlpha As Byte,
        enabledInnerAlpha As Byte,
        disabledInnerAlpha As Byte,
        topMixWhite As Single,
        topMixMid As Single,
        bottomColdMix As Single) As GroupBoxTitlePlateVisualTheme

        Dim topBlend As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, topMixMid)
        ' The white pass runs only for a positive topMixWhite. The strength-0 call (0.0F) keeps
        ' topBlend as Mix(SurfaceTop, SurfaceMid, 0.28F) alone, while strength 2 mixes at 0.18F
        ' and then toward white at 0.08F.
        If topMixWhite > 0F Then
            topBlend = Values.ColorMath.Mix(topBlend, SkiaSharp.SKColors.White, topMixWhite)
        End If

        ' These plate alphas are fixed here (255 and 190 for the top, 248 and 178 for the bottom)
        ' and do not vary between the three calls.
        Dim topColor As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(topBlend, 255.0F)
        Dim topColorDisabled As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(topBlend, 190.0F)
        Dim bottomBlend As SkiaSharp.SKColor = Values.ColorMath.Mix(surface.SurfaceMid, surface.BackgroundColdTint, bottomColdMix)

        Dim bottomColor As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(bottomBlend, 248.0F)
        Dim bottomColorDisabled As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(bottomBlend, 178.0F)

        ' Arguments go enabled first (shadow, top, bottom, outer, inner), then the disabled five
        ' in the same order. The constructor is positional, so this order keeps the states
        ' matched.
        Return New GroupBoxTitlePlateVisualTheme(
            Values.ColorMath.WithAlpha(surface.ShadowBase, enabledShadowAlpha),
            topColor,
            bottomColor,
            Values.ColorMath.WithAlpha(surface.BorderOuter, enabledOuterAlpha),
            Values.ColorMath.WithAlpha(surface.BorderInner, enabledInnerAlpha),
            Values.ColorMath.WithAlpha(surface.ShadowBase, disabledShadowAlpha),
            topColorDisabled,
            bottomColorDisabled,
            Values.ColorMath.WithAlpha(surface.BorderOuter, disabledOuterAlpha),
            Values.ColorMath.WithAlpha(surface.BorderInner, disabledInnerAlpha))
    End Function
End Class
End Namespace
