' Derives the top bar's eleven colors from a shared theme foundation. After checking the brand,
' neutral, text and surface groups, it builds the fill with
' ThemeColorStyling.CreateArchitecturalBarTone from a mix of the middle surface color and the soft
' brand primary. The border is built from that fill. The remaining colors come from Mix and
' TowardBlack on brand, surface and neutral colors, and all eleven are passed in order to a
' TopBarThemeRecipe.
Imports JalriRex.Theming
Imports SkiaSharp
Imports JalriRex.Values.ColorMath
Imports JalriRex.TopBar.Theming

Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelTopBarThemeRecipeFactory

    Private Sub New()
    End Sub

    Public Shared Function Create(
        foundation As IThemeFoundation
    ) As TopBarThemeRecipe

        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand = foundation.Brand
        Dim neutral = foundation.Neutrals
        Dim textColor = foundation.TextColors
        Dim surface = foundation.Surface

        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If

        If neutral Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If

        If textColor Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        Dim fill As SKColor = ThemeColorStyling.CreateArchitecturalBarTone(
            Mix(
                surface.SurfaceMid,
                brand.BrandPrimarySoft,
                0.22F),
            brand.BrandPrimary,
            0.1F,
            0.18F,
            255)
        ' Built from fill, so it must come after it; only fill and border go through
        ' CreateArchitecturalBarTone.
        Dim border As SKColor = ThemeColorStyling.CreateArchitecturalBarTone(
            fill,
            brand.BrandPrimarySoft,
            0.16F,
            0.04F,
            255)

        ' fill is darkened with TowardBlack at 0.16 before it is mixed with the secondary brand
        ' color at 0.12.
        Dim tint1 As SKColor = Mix(
        TowardBlack(fill, 0.16F),
        brand.BrandSecondary,
        0.12F
    )

        ' SKColor.WithAlpha(255) replaces whatever alpha the mix produced with full opacity;
        ' white007 below has no such step and keeps the mixed alpha.
        Dim white014 As SKColor = Mix(
            SKColors.White,
            brand.BrandPrimarySoft,
            0.22F
        ).WithAlpha(255)

        Dim borderOuter As SKColor = Mix(
        surface.BorderOuter,
        TowardBlack(brand.BrandSilver, 0.18F),
        0.34F
    )

        Dim white007 As SKColor = Mix(
        SKColors.White,
        brand.BrandPrimarySoft,
        0.08F
    )

        Dim borderInner As SKColor = Mix(
        surface.BorderInner,
        TowardBlack(brand.BrandSecondary, 0.28F),
        0.26F
    )

        Dim bottomLine As SKColor = Mix(
            neutral.BorderStrong,
            brand.BrandSecondary,
            0.22F
        )

        Dim depth1 As SKColor = Mix(
        surface.ShadowBase,
        TowardBlack(brand.BrandSecondary, 0.16F),
        0.18F
    )

        ' depth2 is the only color mixed with plain black rather than with a darkened brand color.
        Dim depth2 As SKColor = Mix(
        surface.BorderInner,
        SKColors.Black,
        0.3F
    )

        ' The strong brand primary is darkened at 0.24 before being mixed with the primary text
        ' color at 0.1.
        Dim actionForeground As SKColor = Mix(
        textColor.PrimaryText,
        TowardBlack(brand.BrandPrimaryStrong, 0.24F),
        0.1F)

        Return New TopBarThemeRecipe(
            fill,
            border,
            tint1,
            white014,
            borderOuter,
            white007,
            borderInner,
            bottomLine,
            depth1,
            depth2,
            actionForeground
        )
    End Function

End Class
End Namespace
