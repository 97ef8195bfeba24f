' Describes a framed surface in two forms. FrameSurfaceSpec splits it into body, lift and border
' specs, while FrameSurfacePalette holds the same body and lift values flattened into prefixed
' fields, plus a border palette that has colors only. The border spec adds stroke widths, inset,
' alpha, blur and per-layer draw flags that the palette lacks, so a palette alone cannot fill
' those border fields.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Rendering
''' <summary>
''' These fields match the first seven FrameSurfacePalette fields by name and type.
''' </summary>
Friend Structure FrameSurfaceBodySpec
    Public TopColor As SKColor
    Public MidColor As SKColor
    Public BottomColor As SKColor
    Public WashColor As SKColor

    Public DrawColdTint As Boolean
    Public ColdTintColor As SKColor
    Public ColdTintAlpha As Byte
End Structure

''' <summary>
''' Has the same fields as CardPremiumOverlaySpec.
''' </summary>
Friend Structure FrameSurfaceBorderSpec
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

    Public DrawOuter As Boolean
    Public DrawInner As Boolean
    Public DrawHairline As Boolean
    Public DrawGlow As Boolean
End Structure

''' <summary>
''' Draw, TopColor, MidColor and the three sizes match the Lift-prefixed fields of
''' FrameSurfacePalette.
''' </summary>
Friend Structure FrameSurfaceLiftSpec
    Public Draw As Boolean
    Public TopColor As SKColor
    Public MidColor As SKColor
    Public InsetXPx As Single
    Public InsetTopPx As Single
    Public HeightPx As Single
End Structure

Friend Structure FrameSurfacePalette
    Public TopColor As SKColor
    Public MidColor As SKColor
    Public BottomColor As SKColor
    Public WashColor As SKColor

    Public DrawColdTint As Boolean
    Public ColdTintColor As SKColor
    Public ColdTintAlpha As Byte

    Public DrawLift As Boolean
    Public LiftTopColor As SKColor
    Public LiftMidColor As SKColor
    Public LiftInsetXPx As Single
    Public LiftInsetTopPx As Single
    Public LiftHeightPx As Single

    Public Border As FrameSurfaceBorderPalette
End Structure

Friend Structure FrameSurfaceBorderPalette
    Public OuterColor As SKColor
    Public InnerColor As SKColor
    Public HairlineColor As SKColor
    Public GlowColor As SKColor
End Structure

Friend Structure FrameSurfaceSpec
    Public Body As FrameSurfaceBodySpec
    Public Lift As FrameSurfaceLiftSpec
    Public Border As FrameSurfaceBorderSpec
End Structure
End Namespace
