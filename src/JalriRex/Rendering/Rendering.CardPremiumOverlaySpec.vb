' Holds the settings for a layered card overlay: four layer colors and stroke widths, an inner
' inset, alpha and blur values, and a Draw flag for each layer. Its fields match
' FrameSurfaceBorderSpec one for one.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Rendering
Friend Structure CardPremiumOverlaySpec
    Public OuterColor As SKColor
    Public InnerColor As SKColor
    Public HairlineColor As SKColor
    Public GlowColor As SKColor

    Public OuterStrokePx As Single
    Public InnerStrokePx As Single
    Public HairlineStrokePx As Single
    Public GlowStrokePx As Single

    Public InnerInsetPx As Single
    Public HairlineAlpha As Byte
    Public GlowAlpha As Byte
    Public GlowBlurSigmaPx As Single

    ''' <summary>
    ''' Each Draw flag goes with the color and stroke of the same layer name.
    ''' </summary>
    Public DrawOuter As Boolean
    Public DrawInner As Boolean
    Public DrawHairline As Boolean
    Public DrawGlow As Boolean
End Structure
End Namespace
