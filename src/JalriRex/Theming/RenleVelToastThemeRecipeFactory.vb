' Turns a shared theme foundation into the toast theme recipe. The foundation and five of its
' groups must be present, or creation throws before any color is computed. Text colors are taken
' directly. Five tone bases are each made by passing a source color, or a mix of two, through
' ThemeColorStyling.ConstrainPerceptual with its own two pairs of bounds. Each tone palette
' receives its base twice, and text and tones are wrapped into a ToastThemeRecipe.
Imports SkiaSharp
Imports JalriRex.Values.ColorMath

Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelToastThemeRecipeFactory

    ''' <summary>
    ''' Private constructor, so the class is used only through its shared Create function.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As ToastThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand = foundation.Brand
        Dim neutral = foundation.Neutrals
        Dim semantic = foundation.Semantics
        Dim textColor = foundation.TextColors
        Dim surface = foundation.Surface

        ' The argument itself is present here, so a missing group raises InvalidOperationException
        ' naming the group; the first missing group in this order is the one reported.
        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If

        If neutral Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If

        If semantic Is Nothing Then
            Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
        End If

        If textColor Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        Dim text As New ToastTextTheme(
            textColor.PrimaryText,
            textColor.SecondaryText
        )

        ' Brand silver mixed with the cold background tint at 0.42, then held within the bounds
        ' 0.72 to 0.84 and 0.01 to 0.03.
        Dim defaultFill As SKColor = ThemeColorStyling.ConstrainPerceptual(
            MixPerceptualLch(
                brand.BrandSilver,
                surface.BackgroundColdTint,
                0.42F
            ),
            0.72F,
            0.84F,
            0.01F,
            0.03F
        )

        ' Only the information tone and the default tone start from a mix; success, warning and
        ' error start straight from their semantic colors.
        Dim informationBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
            MixPerceptualLch(
                brand.BrandHighlight,
                brand.BrandPrimary,
                0.24F
            ),
            0.52F,
            0.66F,
            0.03F,
            0.08F
        )

        Dim successBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
            semantic.Success,
            0.5F,
            0.68F,
            0.03F,
            0.09F
        )

        Dim warningBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
            semantic.Warning,
            0.6F,
            0.78F,
            0.035F,
            0.1F
        )

        Dim errorBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
            semantic.Danger,
            0.56F,
            0.74F,
            0.03F,
            0.09F
        )

        ' Both arguments of every palette are the same base, so a tone's two palette colors never
        ' differ in this recipe; the order is default, information, success, warning, error.
        Dim tones As New ToastTonesTheme(
            New ToastTonePaletteTheme(defaultFill, defaultFill),
            New ToastTonePaletteTheme(informationBase, informationBase),
            New ToastTonePaletteTheme(successBase, successBase),
            New ToastTonePaletteTheme(warningBase, warningBase),
            New ToastTonePaletteTheme(errorBase, errorBase)
        )

        Return New ToastThemeRecipe(
            text,
            tones
        )
    End Function

End Class
End Namespace
