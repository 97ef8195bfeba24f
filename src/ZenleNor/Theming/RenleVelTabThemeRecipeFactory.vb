' Builds the tab theme recipe from a foundation palette. Create checks the foundation and its
' brand, neutral, text and surface parts. It blends surface colors with neutrals or brand tones
' and passes the results, together with numeric constants, into the strip and item themes. The
' background blends are also limited by ThemeColorStyling.ConstrainPerceptual with fixed ranges.
' The nav and text themes take text colors unchanged, and all four parts are returned as one
' TabThemeRecipe.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelTabThemeRecipeFactory

        ''' <summary>
        ''' The constructor is private, so the class is only used through its Shared Create
        ''' function.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IJalriRexFoundation) As TabThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            ' Each part is read once into a local, so it is fetched a single time and checked
            ' before any blend uses it.
            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            ' A missing part throws InvalidOperationException rather than ArgumentNullException,
            ' because the argument itself was given. The checks run in order, so the first missing
            ' part is the one reported.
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

            ' Arguments are positional: two constrained background colors, a wash blended with the
            ' brand highlight, numeric values, and last a border blended from the outer and inner
            ' borders. The second background uses lower range constants (0.84 to 0.94) than the
            ' first (0.9 to 0.98).
            Dim tabStripTheme As New DRAVOLIOTabStripTheme(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(surface.SurfaceTop, neutrals.Surface0, 0.16F),
                    0.9F,
                    0.98F,
                    0.004F,
                    0.02F
                ),
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(surface.SurfaceMid, neutrals.Surface1, 0.14F),
                    0.84F,
                    0.94F,
                    0.006F,
                    0.024F
                ),
                ZenleNor.Values.ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.06F),
                28,
                SKColors.White,
                18,
                0.26F,
                0.032F,
                0.985F,
                ZenleNor.Values.ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.32F)
            )

            ' Built like the strip theme, with two differences: the first background blends with
            ' BrandSilverSoft instead of a neutral, and the border and wash come before the
            ' numeric values.
            Dim tabItemTheme As New DRAVOLIOTabItemTheme(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.12F),
                    0.9F,
                    0.98F,
                    0.004F,
                    0.02F
                ),
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(surface.SurfaceBot, neutrals.Surface1, 0.1F),
                    0.82F,
                    0.92F,
                    0.006F,
                    0.024F
                ),
                ZenleNor.Values.ColorMath.Mix(surface.BorderOuter, neutrals.BorderDefault, 0.22F),
                ZenleNor.Values.ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.08F),
                24,
                SKColors.White,
                18,
                0.28F,
                0.03F,
                0.985F
            )

            ' The nav and text themes both use PrimaryText, so changing that one foundation color
            ' recolors both.
            Dim tabNavTheme As New DRAVOLIOTabNavTheme(textColors.PrimaryText)
            Dim tabTextTheme As New DRAVOLIOTabTextTheme(textColors.PrimaryText, textColors.DisabledText)

            Return New TabThemeRecipe(
                tabStripTheme,
                tabItemTheme,
                tabNavTheme,
                tabTextTheme
            )
        End Function

    End Class

End Namespace
