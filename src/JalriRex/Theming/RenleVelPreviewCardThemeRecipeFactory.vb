' Builds the preview card recipe from a theme foundation. Create checks the foundation and its
' four parts, then derives shell, viewport, toolbar and text colours and wraps them in a
' PreviewCardThemeRecipe. Each colour is a mix of foundation roles, or a role as given, with an
' explicit alpha applied here.
Imports JalriRex.Values

Namespace JalriRex.Theming
''' <summary>
''' RenleVel preview card (preview workbench) recipe.
''' </summary>
Friend NotInheritable Class RenleVelPreviewCardThemeRecipeFactory

    ''' <summary>
    ''' The private constructor means the class serves only through its shared Create.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As PreviewCardThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim brand As IBrandTheme = foundation.Brand
        Dim neutrals As INeutralTheme = foundation.Neutrals
        Dim textColors As ITextColorTheme = foundation.TextColors
        Dim surface As IAcrylicSurfaceTheme = foundation.Surface

        If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

        ' The shell base at alpha 210 is about 82% opaque (210/255), so some of what lies beneath
        ' still shows through.
        Dim shellBase As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.SurfaceTop, neutrals.Surface1, 0.08F), 210)
        Dim shellBorder As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.18F), 108)
        Dim shellTheme As New PreviewCardShellTheme(shellBase, shellBorder)

        Dim viewportBorder As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderInner, neutrals.BorderStrong, 0.08F), 92)
        Dim viewportShadow As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, neutrals.BorderStrong, 0.06F), 88)
        Dim viewportTheme As New PreviewCardViewportTheme(viewportBorder, viewportShadow)

        ' toolbarStart nests two mixes: it first blends strong and soft brand primary, then blends
        ' that result with the surface shadow. Its alpha of 220, against toolbarEnd's 74, makes
        ' the two toolbar colours differ strongly in opacity.
        Dim toolbarStart As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandPrimarySoft, 0.35F), surface.ShadowBase, 0.28F), 220)
        Dim toolbarEnd As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.SurfaceTop, brand.BrandPrimarySoft, 0.18F), 74)
        Dim toolbarBorder As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, brand.BrandPrimaryStrong, 0.22F), 92)
        ' Button text states step up in brand strength. The normal state mixes in BrandPrimary at
        ' 0.16 and is lightly desaturated, while hover and pressed mix in BrandPrimaryStrong at
        ' 0.22 and 0.38.
        Dim toolbarButtonText As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimary, 0.16F), 0.02F), 245)
        Dim toolbarButtonHoverText As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimaryStrong, 0.22F), 255)
        Dim toolbarButtonPressedText As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimaryStrong, 0.38F), 255)
        ' Disabled text is the foundation's DisabledText with only its alpha changed, set to 135.
        Dim toolbarButtonDisabledText As SkiaSharp.SKColor = ColorMath.WithAlpha(textColors.DisabledText, 135)
        Dim toolbarTheme As New PreviewCardToolbarTheme(
            toolbarStart,
            toolbarEnd,
            toolbarBorder,
            toolbarButtonText,
            toolbarButtonHoverText,
            toolbarButtonPressedText,
            toolbarButtonDisabledText)

        ' Image dimension text is the foundation's muted text at alpha 150.
        Dim imageDimensionText As SkiaSharp.SKColor = ColorMath.WithAlpha(textColors.MutedText, 150)
        Dim textTheme As New PreviewCardTextTheme(imageDimensionText)

        Return New PreviewCardThemeRecipe(
            shellTheme,
            viewportTheme,
            toolbarTheme,
            textTheme)
    End Function
End Class
End Namespace
