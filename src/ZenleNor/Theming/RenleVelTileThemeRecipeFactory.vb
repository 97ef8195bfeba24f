' Builds the tile theme recipe from a foundation palette. Create checks the foundation and its
' four parts. It blends surface colors with neutrals, brand silver, white or black and then sets a
' fixed alpha on each result, giving near-opaque tops for the normal, hover and selected states
' and faint border, highlight and shadow colors. Text colors pass through unchanged, and the icon
' color blends secondary text with the secondary brand color. The surface, text and icon themes
' are returned as one TileThemeRecipe.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelTileThemeRecipeFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IJalriRexFoundation) As TileThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            ' Each missing part throws with its own message. Brand must be present because the
            ' border and icon colors below blend brand tones.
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

            ' SKColor.WithAlpha replaces the alpha of the blended color. Whatever alpha the
            ' foundation colors had, this top ends at 239 of 255, the hover top at 248 and the
            ' selected top at 242.
            Dim normalTop As SKColor =
                ZenleNor.Values.ColorMath.Mix(surface.SurfaceTop, neutrals.Surface0, 0.12F).
                WithAlpha(239)

            Dim hoverTop As SKColor =
                ZenleNor.Values.ColorMath.Mix(surface.SurfaceMid, neutrals.Surface0, 0.18F).
                WithAlpha(248)

            Dim selectedTop As SKColor =
                ZenleNor.Values.ColorMath.Mix(surface.SurfaceBot, neutrals.Surface0, 0.1F).
                WithAlpha(242)

            ' The border, highlight and shadow get alphas from 24 to 40, about a tenth to a sixth
            ' of opaque, so they only tint the tile edge.
            Dim normalBorderOuter As SKColor =
                ZenleNor.Values.ColorMath.Mix(surface.BorderOuter, brand.BrandSilver, 0.18F).
                WithAlpha(30)

            Dim normalBorderInner As SKColor =
                ZenleNor.Values.ColorMath.Mix(surface.BorderInner, SKColors.White, 0.08F).
                WithAlpha(34)

            Dim normalHighlight As SKColor =
                ZenleNor.Values.ColorMath.Mix(SKColors.White, surface.SurfaceTop, 0.12F).
                WithAlpha(40)

            Dim normalShadow As SKColor =
                ZenleNor.Values.ColorMath.Mix(surface.BorderInner, SKColors.Black, 0.16F).
                WithAlpha(24)

            ' Seven positional colors: the three tops differ per state, while a single set of
            ' border, highlight and shadow colors is passed, not one per state.
            Dim tileSurfaceTheme As New DRAVOLIOTileSurfaceTheme(
                normalTop,
                hoverTop,
                selectedTop,
                normalBorderOuter,
                normalBorderInner,
                normalHighlight,
                normalShadow
            )

            Dim tileTextTheme As New DRAVOLIOTileTextTheme(
                textColors.PrimaryText,
                textColors.MutedText,
                textColors.DisabledText
            )

            ' This is the only use of BrandSecondary in the tile recipe. The disabled icon reuses
            ' DisabledText unchanged.
            Dim iconNormalColor As SKColor =
                ZenleNor.Values.ColorMath.Mix(
                    textColors.SecondaryText,
                    brand.BrandSecondary,
                    0.14F
                )

            Dim tileIconTheme As New DRAVOLIOTileIconTheme(
                iconNormalColor,
                textColors.DisabledText
            )

            Return New TileThemeRecipe(
                tileSurfaceTheme,
                tileTextTheme,
                tileIconTheme
            )
        End Function

    End Class

End Namespace
