' Builds the media theme recipe from the foundation's brand, surface, neutral and text colours:
' four region themes, a control theme and a text theme. Each region's three surface stops are
' built in three steps: a Mix, then a TowardPerceptualLch pull toward a second colour, then a
' clamp through ThemeColorStyling.ConstrainPerceptual. Border and lift colours pass through fixed
' clamps before their alpha is set. The three private helpers only supply clamp bounds, so each
' band is defined in one place.
Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
    Friend NotInheritable Class RenleVelMediaThemeRecipeFactory
        Private Sub New()
            ' Functional-class not constructible
        End Sub

        ''' <summary>
        ''' Throws ArgumentNullException for a missing foundation and InvalidOperationException for
        ''' a missing Brand, Surface, TextColors or Neutrals, in that order, before any colour is
        ''' built.
        ''' </summary>
        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As MediaThemeRecipe
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface
            Dim text As IMASTextColorTheme = foundation.TextColors
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals

            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            If text Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")

            ' Brand colours are read once into locals because several of them appear in more than
            ' one region below.
            Dim brandPrimary As SKColor = brand.BrandPrimary
            Dim brandPrimarySoft As SKColor = brand.BrandPrimarySoft
            Dim brandPrimaryStrong As SKColor = brand.BrandPrimaryStrong
            Dim brandSilver As SKColor = brand.BrandSilver
            Dim brandSilverSoft As SKColor = brand.BrandSilverSoft
            Dim brandHighlight As SKColor = brand.BrandHighlight

            ' Each stop is clamped to its own band, lightness first and chroma second as
            ' LimitSurface's parameter names give. The lightness bands descend from top to bottom,
            ' for clay 0.91 to 0.98, then 0.86 to 0.95, then 0.82 to 0.92, and neighbouring bands
            ' overlap, so adjacent stops can end up equally light.
            Dim clayTop As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceTop, brandSilverSoft, 0.18F), surface.BackgroundColdTint, 0.08F), 0.91F, 0.98F, 0.008F, 0.028F)
            Dim clayMid As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceMid, brandSilver, 0.14F), surface.MaterialWash, 0.08F), 0.86F, 0.95F, 0.01F, 0.03F)
            Dim clayBottom As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceBot, brandPrimarySoft, 0.055F), neutrals.MetallicSoft, 0.06F), 0.82F, 0.92F, 0.01F, 0.032F)

            ' Lucid bands sit slightly above clay's, for example top 0.93 to 0.985 against 0.91 to
            ' 0.98.
            Dim lucidTop As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceTop, brandHighlight, 0.12F), brandSilverSoft, 0.08F), 0.93F, 0.985F, 0.008F, 0.026F)
            Dim lucidMid As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceMid, brandSilverSoft, 0.22F), surface.MaterialWash, 0.06F), 0.89F, 0.955F, 0.01F, 0.028F)
            Dim lucidBottom As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceBot, brandPrimarySoft, 0.055F), brandSilver, 0.06F), 0.85F, 0.93F, 0.01F, 0.03F)

            ' Data stops allow more chroma, a minimum of 0.012 against clay's 0.008 at the top,
            ' and their bottom stop reaches down to lightness 0.78.
            Dim dataTop As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceTop, surface.BackgroundColdTint, 0.32F), brandSilverSoft, 0.06F), 0.88F, 0.955F, 0.012F, 0.034F)
            Dim dataMid As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceMid, brandSilverSoft, 0.14F), surface.BackgroundColdTint, 0.12F), 0.83F, 0.925F, 0.012F, 0.036F)
            Dim dataBottom As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceBot, neutrals.MetallicSoft, 0.18F), brandPrimarySoft, 0.04F), 0.78F, 0.89F, 0.012F, 0.036F)

            ' Alert starts one surface lower: its top is built from SurfaceMid and its middle from
            ' SurfaceBot, giving the darkest bands of the four regions, down to 0.76.
            Dim alertTop As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceMid, brandSilverSoft, 0.18F), surface.BackgroundColdTint, 0.08F), 0.86F, 0.94F, 0.012F, 0.034F)
            Dim alertMid As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceBot, brandSilver, 0.16F), surface.MaterialWash, 0.06F), 0.82F, 0.91F, 0.012F, 0.034F)
            Dim alertBottom As SKColor = LimitSurface(TowardPerceptualLch(Mix(surface.SurfaceBot, neutrals.MetallicEdge, 0.1F), brandPrimarySoft, 0.035F), 0.76F, 0.86F, 0.012F, 0.036F)

            ' Region slots are three stops, a line colour clamped by LimitLine, two colours
            ' clamped by LimitLift, the shadow base, then brandPrimary. Between regions only the
            ' mix partners and alphas change; clay has the strongest line at alpha 112, against
            ' 72, 58 and 88 for the others.
            Dim clayRegion As DRAVOLIOMediaRegionTheme = New DRAVOLIOMediaRegionTheme(
                clayTop,
                clayMid,
                clayBottom,
                WithAlpha(LimitLine(Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.18F)), 112),
                WithAlpha(LimitLift(Mix(surface.BorderInner, brandHighlight, 0.1F)), 64),
                WithAlpha(LimitLift(Mix(surface.MaterialWash, brandHighlight, 0.1F)), 44),
                WithAlpha(surface.ShadowBase, 46),
                brandPrimary)
            Dim lucidRegion As DRAVOLIOMediaRegionTheme = New DRAVOLIOMediaRegionTheme(
                lucidTop,
                lucidMid,
                lucidBottom,
                WithAlpha(LimitLine(Mix(surface.BorderOuter, brandPrimary, 0.08F)), 72),
                WithAlpha(LimitLift(Mix(surface.BorderInner, brandHighlight, 0.08F)), 64),
                WithAlpha(LimitLift(Mix(surface.MaterialWash, brandHighlight, 0.14F)), 58),
                WithAlpha(surface.ShadowBase, 34),
                brandPrimary)
            Dim dataRegion As DRAVOLIOMediaRegionTheme = New DRAVOLIOMediaRegionTheme(
                dataTop,
                dataMid,
                dataBottom,
                WithAlpha(LimitLine(Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.14F)), 58),
                WithAlpha(LimitLift(Mix(surface.BorderInner, surface.SurfaceTop, 0.08F)), 38),
                WithAlpha(LimitLift(Mix(surface.MaterialWash, surface.SurfaceTop, 0.16F)), 34),
                WithAlpha(surface.ShadowBase, 32),
                brandPrimary)
            Dim alertRegion As DRAVOLIOMediaRegionTheme = New DRAVOLIOMediaRegionTheme(
                alertTop,
                alertMid,
                alertBottom,
                WithAlpha(LimitLine(Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.22F)), 88),
                WithAlpha(LimitLift(Mix(surface.BorderInner, surface.SurfaceTop, 0.08F)), 48),
                WithAlpha(LimitLift(Mix(surface.MaterialWash, brandSilverSoft, 0.12F)), 38),
                WithAlpha(surface.ShadowBase, 42),
                brandPrimary)

            ' uploadTop skips the TowardPerceptualLch step and is only mixed and clamped; it then
            ' appears at alpha 72 as the first control colour.
            Dim uploadTop As SKColor = LimitSurface(Mix(surface.SurfaceMid, brandPrimarySoft, 0.055F), 0.86F, 0.955F, 0.01F, 0.032F)
            Dim controls As DRAVOLIOMediaControlTheme = New DRAVOLIOMediaControlTheme(
                WithAlpha(uploadTop, 72),
                WithAlpha(Mix(surface.SurfaceTop, brandPrimary, 0.16F), 132),
                WithAlpha(LimitLine(Mix(surface.BorderOuter, brandPrimary, 0.12F)), 82),
                Mix(text.PrimaryText, brandPrimaryStrong, 0.14F),
                Mix(text.MutedText, brandSilver, 0.12F))
            ' PrimaryText, MutedText and DisabledText are kept as they are; only the second slot
            ' is tinted toward BrandSilver at 0.18.
            Dim textTheme As DRAVOLIOMediaTextTheme = New DRAVOLIOMediaTextTheme(
                text.PrimaryText,
                Mix(text.PrimaryText, brandSilver, 0.18F),
                text.MutedText,
                text.DisabledText)

            ' Constructor order is clay, lucid, data, alert, then controls and text.
            Return New MediaThemeRecipe(clayRegion, lucidRegion, dataRegion, alertRegion, controls, textTheme)
        End Function

        ''' <summary>
        ''' Passes its bounds straight through; LimitLine and LimitLift below call the same method
        ''' with fixed bounds.
        ''' </summary>
        Private Shared Function LimitSurface(ByVal c As SKColor,
                                             ByVal minLightness As Single,
                                             ByVal maxLightness As Single,
                                             ByVal minChroma As Single,
                                             ByVal maxChroma As Single) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(c, minLightness, maxLightness, minChroma, maxChroma)
        End Function

        ''' <summary>
        ''' Fixed band for line colours: lightness 0.62 to 0.82, reaching below the floor of every
        ''' surface band (the lowest is 0.76), with chroma 0.012 to 0.036.
        ''' </summary>
        Private Shared Function LimitLine(ByVal c As SKColor) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(c, 0.62F, 0.82F, 0.012F, 0.036F)
        End Function

        ''' <summary>
        ''' Fixed band for lift colours: lightness 0.9 to 0.985, at the top of the surface ranges,
        ''' with a chroma floor of 0.006 that is lower than any surface band's.
        ''' </summary>
        Private Shared Function LimitLift(ByVal c As SKColor) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(c, 0.9F, 0.985F, 0.006F, 0.026F)
        End Function
    End Class
End Namespace
