Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Builds the top bar recipe from brand, neutral, surface and text colours.
    ''' </summary>
    Friend NotInheritable Class RenleVelTopBarThemeRecipeFactory

        ''' <summary>
        ''' Blocks instances; only the shared Create function is meant to be called.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Validates the foundation as the tooltip factory does, then derives three host tones and
        ''' eight tab and text colours; only hostHighlight and hostShadow build on an earlier local
        ''' (hostBase), the rest read the foundation directly.
        ''' </summary>
        Friend Shared Function Create(foundation As IJalriRexFoundation) As ZenleNor.TopBar.Theming.TopBarThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            ' Every part is checked before colour work starts, so a missing one fails with
            ' InvalidOperationException naming it and nothing is partly built.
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

            ' hostBase first mixes SurfaceMid with BrandPrimarySoft at 0.22, then shapes that
            ' through CreateArchitecturalBarTone against BrandPrimary with weights 0.1 and 0.18;
            ' hostHighlight reuses the helper on hostBase with the soft brand colour and weights
            ' 0.16 and 0.04.
            Dim hostBase As SKColor =
                ThemeColorStyling.CreateArchitecturalBarTone(
                    ZenleNor.Values.ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.22F),
                    brand.BrandPrimary,
                    0.1F,
                    0.18F,
                    255
                )

            ' Built from hostBase, as is hostShadow below, so hostBase must come first.
            Dim hostHighlight As SKColor =
                ThemeColorStyling.CreateArchitecturalBarTone(
                    hostBase,
                    brand.BrandPrimarySoft,
                    0.16F,
                    0.04F,
                    255
                )

            ' hostShadow does not go through the bar-tone helper: it darkens hostBase by 0.16 and
            ' then mixes in BrandSecondary at 0.12.
            Dim hostShadow As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    ZenleNor.Values.ColorMath.TowardBlack(hostBase, 0.16F),
                    brand.BrandSecondary,
                    0.12F
                )

            ' WithAlpha(255) makes the gloss fully opaque whatever alpha the mix returns.
            Dim tabGloss As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    SKColors.White,
                    brand.BrandPrimarySoft,
                    0.22F
                ).WithAlpha(255)

            ' tabStroke is the only colour here built from BrandSilver, darkened by 0.18 before it
            ' is mixed with BorderOuter at 0.34.
            Dim tabStroke As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    surface.BorderOuter,
                    ZenleNor.Values.ColorMath.TowardBlack(brand.BrandSilver, 0.18F),
                    0.34F
                )

            ' Unlike tabGloss, no WithAlpha(255) is applied here, so this colour keeps whatever
            ' alpha Mix returns.
            Dim tabInnerStroke As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    SKColors.White,
                    brand.BrandPrimarySoft,
                    0.08F
                )

            ' BrandSecondary feeds four colours (hostShadow, tabInnerGlare, tabHighlightGradient,
            ' tabOuterShadow), two of them after darkening by 0.28 and 0.16, so retuning it shifts
            ' all four.
            Dim tabInnerGlare As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    surface.BorderInner,
                    ZenleNor.Values.ColorMath.TowardBlack(brand.BrandSecondary, 0.28F),
                    0.26F
                )

            ' tabHighlightGradient is the only colour here taken from the neutral palette, via
            ' BorderStrong.
            Dim tabHighlightGradient As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    neutrals.BorderStrong,
                    brand.BrandSecondary,
                    0.22F
                )

            Dim tabOuterShadow As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    surface.ShadowBase,
                    ZenleNor.Values.ColorMath.TowardBlack(brand.BrandSecondary, 0.16F),
                    0.18F
                )

            ' tabHighlightShadow uses no brand colour, only BorderInner pulled toward black at
            ' 0.3, so brand changes leave it untouched.
            Dim tabHighlightShadow As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    surface.BorderInner,
                    SKColors.Black,
                    0.3F
                )

            ' Starts from PrimaryText with a small pull toward a darkened BrandPrimaryStrong, so
            ' changing that brand colour also shifts the bar text.
            Dim textBase As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    textColors.PrimaryText,
                    ZenleNor.Values.ColorMath.TowardBlack(brand.BrandPrimaryStrong, 0.24F),
                    0.1F
                )

            ' All eleven arguments are positional SKColors, and a swap compiles silently.
            Return New ZenleNor.TopBar.Theming.TopBarThemeRecipe(
                hostBase,
                hostHighlight,
                hostShadow,
                tabGloss,
                tabStroke,
                tabInnerStroke,
                tabInnerGlare,
                tabHighlightGradient,
                tabOuterShadow,
                tabHighlightShadow,
                textBase
            )
        End Function

    End Class

End Namespace
