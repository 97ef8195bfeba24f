' Derives the tooltip's surface and text colors from a shared theme foundation. It requires the
' brand, neutral, text and surface groups. It then builds three gradient stops by mixing each
' foundation surface color with a neutral and pulling it toward a brand silver with
' TowardPerceptualLch. Each stop is held inside ThemeColorStyling.ConstrainPerceptual bounds whose
' first pair steps down from stop to stop. Washes, borders, highlights, depth and the divider are
' built the same way, mostly from those stops or earlier results, and most get an explicit alpha
' afterwards. The eleven surface colors and the primary text color go into a TooltipThemeRecipe.
Imports SkiaSharp
Imports JalriRex.Values.ColorMath
Imports JalriRex.Theming

Namespace JalriRex.Theming

    Friend NotInheritable Class RenleVelTooltipThemeRecipeFactory

        Private Sub New()
        End Sub

        Public Shared Function Create(foundation As IThemeFoundation) As TooltipThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand = foundation.Brand
            Dim neutral = foundation.Neutrals
            Dim textColor = foundation.TextColors
            Dim surfaceTheme = foundation.Surface

            ' Semantics and Interaction are not read by this factory, so only these four groups
            ' are required.
            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If

            If neutral Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If

            If textColor Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If

            If surfaceTheme Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' The first bound pair steps down across the three stops: 0.92 to 0.98 here, 0.88 to
            ' 0.95 for the middle and 0.82 to 0.9 for the bottom.
            Dim surfaceTop As SKColor = ThemeColorStyling.ConstrainPerceptual(
                TowardPerceptualLch(
                    Mix(surfaceTheme.SurfaceTop, neutral.Surface0, 0.22F),
                    brand.BrandSilverSoft,
                    0.08F),
                0.92F,
                0.98F,
                0.006F,
                0.022F)

            Dim surfaceMid As SKColor = ThemeColorStyling.ConstrainPerceptual(
                TowardPerceptualLch(
                    Mix(surfaceTheme.SurfaceMid, neutral.MetallicSoft, 0.16F),
                    brand.BrandSilverSoft,
                    0.08F),
                0.88F,
                0.95F,
                0.008F,
                0.024F)

            ' The bottom stop is pulled toward BrandSilver at 0.06, while the top and middle stops
            ' use BrandSilverSoft at 0.08.
            Dim surfaceBot As SKColor = ThemeColorStyling.ConstrainPerceptual(
                TowardPerceptualLch(
                    Mix(surfaceTheme.SurfaceBot, neutral.Surface2, 0.12F),
                    brand.BrandSilver,
                    0.06F),
                0.82F,
                0.9F,
                0.008F,
                0.024F)

            ' WithAlpha is applied after ConstrainPerceptual, so the bounds act on the color
            ' before its alpha is set to 14.
            Dim washSoft As SKColor = WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    TowardPerceptualLch(
                        surfaceTheme.MaterialWash,
                        brand.BrandSilverSoft,
                        0.1F),
                    0.9F,
                    0.965F,
                    0.004F,
                    0.018F),
                14F)

            Dim borderOuter As SKColor = WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    Mix(surfaceTheme.BorderOuter, neutral.BorderDefault, 0.18F),
                    0.68F,
                    0.8F,
                    0.01F,
                    0.028F),
                34F)

            ' Uses surfaceTop from above; these locals depend on earlier ones, so their
            ' declaration order cannot be changed freely.
            Dim borderInner As SKColor = WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    Mix(surfaceTheme.BorderInner, surfaceTop, 0.14F),
                    0.84F,
                    0.94F,
                    0.004F,
                    0.018F),
                12F)

            ' BorderInner mixed with white at 0.16, held in bounds and given alpha 26.
            Dim white014 As SKColor = WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    Mix(surfaceTheme.BorderInner, SKColors.White, 0.16F),
                    0.88F,
                    0.97F,
                    0.004F,
                    0.018F),
                26F)

            ' top1 and top2 build on the constrained stops rather than on foundation colors, so
            ' changing a stop's bounds carries into them.
            Dim top1 As SKColor = WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    Mix(surfaceTop, SKColors.White, 0.12F),
                    0.94F,
                    0.99F,
                    0.004F,
                    0.018F),
                14F)

            Dim top2 As SKColor = WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    Mix(surfaceMid, SKColors.White, 0.08F),
                    0.9F,
                    0.97F,
                    0.004F,
                    0.018F),
                8F)

            ' Unlike its neighbours, bottomDepth gets no WithAlpha and keeps whatever alpha the
            ' mix and the constraint produce.
            Dim bottomDepth As SKColor = ThemeColorStyling.ConstrainPerceptual(
                Mix(surfaceMid, surfaceBot, 0.18F),
                0.82F,
                0.93F,
                0.008F,
                0.024F)

            ' Mixes the two border colors after their alphas of 34 and 12 were applied, then sets
            ' its own alpha to 60.
            Dim contentDivider As SKColor = WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    Mix(borderOuter, borderInner, 0.4F),
                    0.7F,
                    0.88F,
                    0.006F,
                    0.02F),
                60F)

            ' Eleven colors passed by position, in the order they were computed above.
            Dim surface As New TooltipSurfaceTheme(
                surfaceTop,
                surfaceMid,
                surfaceBot,
                washSoft,
                borderOuter,
                borderInner,
                white014,
                top1,
                top2,
                bottomDepth,
                contentDivider
            )

            ' The text group takes only the primary text color; no secondary or disabled text is
            ' derived here.
            Dim text As New TooltipTextTheme(
                textColor.PrimaryText
            )

            Return New TooltipThemeRecipe(
            surface,
            text
        )

        End Function

    End Class

End Namespace
