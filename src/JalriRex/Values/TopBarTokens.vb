' Top bar size, base darkening and gradient factors, separator, shadow, title, vignette, hairline,
' art slash and Occl constants, grouped by blank lines.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
''' <summary>
''' The alphas here are Integer rather than Byte, so the type alone does not keep them within 0–255.
''' </summary>
Friend NotInheritable Class TopBarTokens
    Friend Const Height As Single = 56.0F
    Friend Const PaddingX As Single = 14.0F
    Friend Const PaddingY As Single = 10.0F
    ''' <summary>
    ''' The title may use up to 0.62 of a width, and it is scaled by 1.08.
    ''' </summary>
    Friend Const TitleMaxWidthRatio As Single = 0.62F
    Friend Const TitleBaselineNudge As Single = 0.0F

    Friend Const BaseDarkenT As Single = 0.22F
    Friend Const MatteGradTopT As Single = 0.08F
    Friend Const MatteGradBotT As Single = 0.1F
    ''' <summary>
    ''' Several alphas are 0 (sheen, edge vignette, top hairline and art slashes), so those layers
    ''' have no opacity at their current values.
    ''' </summary>
    Friend Const SheenAlphaBase As Integer = 0

    Friend Const BottomSeparatorAlpha As Integer = 44
    Friend Const BottomSeparatorH As Single = 1.0F
    Friend Const BottomSeparatorInsetX As Single = 0.0F

    ''' <summary>
    ''' The shadow uses alpha 28, a Y offset of 1.05, a blur sigma of 1.25 and padding of 10.
    ''' </summary>
    Friend Const ShadowAlpha As Integer = 28
    Friend Const ShadowOffsetY As Single = 1.05F
    Friend Const ShadowBlurSigma As Single = 1.25F
    Friend Const ShadowPad As Single = 10.0F

    Friend Const TitleScaleMul As Single = 1.08F
    Friend Const TitleAlpha As Integer = 252
    Friend Const TitleEmbossAlpha As Integer = 22
    Friend Const TitleEmbossOffsetY As Single = 0.55F
    ''' <summary>
    ''' TitleLumaDarkCut (0.42) and SmartLumaDarkCut (0.22) are separate luma thresholds. The title
    ''' also mixes 0.22 paper and 0.16 ink.
    ''' </summary>
    Friend Const TitleLumaDarkCut As Single = 0.42F
    Friend Const TitlePaperMixT As Single = 0.22F
    Friend Const TitleInkMixT As Single = 0.16F

    Friend Const EdgeVignetteAlpha As Integer = 0
    Friend Const EdgeVignetteWidthFrac As Single = 0.16F

    Friend Const TopHairlineAlpha As Integer = 0
    Friend Const TopHairlineH As Single = 1.0F
    Friend Const TopHairlineInsetX As Single = 10.0F

    Friend Const ArtSlashesAlpha As Integer = 0
    Friend Const ArtRegionWFrac As Single = 0.33F
    Friend Const ArtSlashStrokeW As Single = 1.0F
    Friend Const ArtSlashGap As Single = 10.0F
    ''' <summary>
    ''' The art slash positions are fractions of the art region, which spans a width fraction of
    ''' 0.33. Slashes are spaced 10 apart with a stroke of 1.
    ''' </summary>
    Friend Const ArtSlashX0Frac As Single = 0.2F
    Friend Const ArtSlashDXFrac As Single = 0.18F
    Friend Const ArtSlashYTopFrac As Single = 0.22F
    Friend Const ArtSlashYBotFrac As Single = 0.18F

    Friend Const SmartLumaDarkCut As Single = 0.22F

    ''' <summary>
    ''' Among the Occl factors, darken (0.56) is the largest, with silver at 0.16 and the anchor
    ''' factors at 0.1 and 0.08.
    ''' </summary>
    Friend Const OcclDarkenT As Single = 0.56F
    Friend Const OcclAnchorDarkT As Single = 0.1F
    Friend Const OcclSilverT As Single = 0.16F
    Friend Const OcclAnchorLightT As Single = 0.08F

    Private Sub New()
    End Sub
End Class
End Namespace
