' Builds the toast theme recipe from a foundation palette. Create checks the foundation and five
' parts, including semantics, and takes primary and secondary text as they are. It then derives
' one fill color per tone. The info and select fills first blend two colors in LCH space and are
' then limited by ThemeColorStyling.ConstrainPerceptual, while the success, warning and danger
' fills pass the semantic colors directly through that limit. The five fills become palettes in
' the tones theme, which is returned with the text theme.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelToastThemeRecipeFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IJalriRexFoundation) As ToastThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim semantics As IMASSemanticTheme = foundation.Semantics
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If

            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If

            ' Semantics is checked here, unlike in the tab and tile factories, because the
            ' success, warning and danger fills read from it.
            If semantics Is Nothing Then
                Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            End If

            If textColors Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If

            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            Dim toastTextTheme As New DRAVOLIOToastTextTheme(
                textColors.PrimaryText,
                textColors.SecondaryText
            )

            ' These two fills use MixPerceptualLch instead of Mix, and each result is then limited
            ' with its own range constants.
            Dim infoFill As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ZenleNor.Values.ColorMath.MixPerceptualLch(
                    brand.BrandSilver,
                    surface.BackgroundColdTint,
                    0.42F
                ),
                0.72F,
                0.84F,
                0.01F,
                0.03F
            )

            Dim selectFill As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ZenleNor.Values.ColorMath.MixPerceptualLch(
                    brand.BrandHighlight,
                    brand.BrandPrimary,
                    0.24F
                ),
                0.52F,
                0.66F,
                0.03F,
                0.08F
            )

            ' The semantic colors are not blended, only constrained with per-tone ranges. Warning
            ' gets the highest ranges of the three: 0.6 to 0.78 and 0.035 to 0.1.
            Dim successFill As SKColor = ThemeColorStyling.ConstrainPerceptual(
                semantics.Success,
                0.5F,
                0.68F,
                0.03F,
                0.09F
            )

            Dim warningFill As SKColor = ThemeColorStyling.ConstrainPerceptual(
                semantics.Warning,
                0.6F,
                0.78F,
                0.035F,
                0.1F
            )

            Dim dangerFill As SKColor = ThemeColorStyling.ConstrainPerceptual(
                semantics.Danger,
                0.56F,
                0.74F,
                0.03F,
                0.09F
            )

            ' Each palette receives the same fill for both of its arguments. The tones constructor
            ' takes them by position in this order: info, select, success, warning, danger.
            Dim toastTonesTheme As New DRAVOLIOToastTonesTheme(
                New ToastTonePaletteTheme(infoFill, infoFill),
                New ToastTonePaletteTheme(selectFill, selectFill),
                New ToastTonePaletteTheme(successFill, successFill),
                New ToastTonePaletteTheme(warningFill, warningFill),
                New ToastTonePaletteTheme(dangerFill, dangerFill)
            )

            Return New ToastThemeRecipe(toastTextTheme, toastTonesTheme)
        End Function

    End Class

End Namespace
