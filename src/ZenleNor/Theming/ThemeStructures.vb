' Declares the value types that carry menu colors: one for the menu's overall surface, one for an
' individual item's surface, and one for item text and icons. Every field is ReadOnly and is
' assigned only in a constructor, so values are fixed once built. Because these are structures,
' they are copied whenever they are assigned or returned. A default instance, such as one obtained
' from Nothing, has every field at its zero value rather than any themed color.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Theming
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOMenuSurfaceTheme
        Friend ReadOnly SurfaceTop As SKColor
        Friend ReadOnly SurfaceMid As SKColor
        Friend ReadOnly SurfaceBot As SKColor
        Friend ReadOnly BorderOuter As SKColor
        Friend ReadOnly BorderInner As SKColor
        Friend ReadOnly Separator As SKColor
        Friend ReadOnly ShadowBase As SKColor
        Friend ReadOnly TopVeilColor As SKColor
        Friend ReadOnly TopVeilAlpha As Byte
        Friend ReadOnly CenterDensityColor As SKColor
        Friend ReadOnly CenterDensityAlpha As Byte
        Friend ReadOnly SideFalloffColor As SKColor
        Friend ReadOnly SideFalloffAlpha As Byte
        Friend ReadOnly BottomAnchorColor As SKColor
        Friend ReadOnly BottomAnchorAlpha As Byte
        Friend ReadOnly TopInnerEdgeColor As SKColor
        Friend ReadOnly TopInnerEdgeAlpha As Byte
        Friend ReadOnly TopInnerEdgeSoftColor As SKColor
        Friend ReadOnly TopInnerEdgeSoftAlpha As Byte
        Friend ReadOnly BottomInnerEdgeColor As SKColor
        Friend ReadOnly BottomInnerEdgeAlpha As Byte
        Friend ReadOnly BottomInnerEdgeSoftColor As SKColor
        Friend ReadOnly BottomInnerEdgeSoftAlpha As Byte

        ''' <summary>
        ''' The twenty-three arguments are positional and many share a type, so an argument placed
        ''' one slot off still compiles. Each layer's alpha must follow its color, as in
        ''' topVeilColor then topVeilAlpha.
        ''' </summary>
        Friend Sub New(surfaceTop As SKColor, surfaceMid As SKColor, surfaceBot As SKColor, borderOuter As SKColor, borderInner As SKColor, separator As SKColor, shadowBase As SKColor, topVeilColor As SKColor, topVeilAlpha As Byte, centerDensityColor As SKColor, centerDensityAlpha As Byte, sideFalloffColor As SKColor, sideFalloffAlpha As Byte, bottomAnchorColor As SKColor, bottomAnchorAlpha As Byte, topInnerEdgeColor As SKColor, topInnerEdgeAlpha As Byte, topInnerEdgeSoftColor As SKColor, topInnerEdgeSoftAlpha As Byte, bottomInnerEdgeColor As SKColor, bottomInnerEdgeAlpha As Byte, bottomInnerEdgeSoftColor As SKColor, bottomInnerEdgeSoftAlpha As Byte)
            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBot = surfaceBot
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.Separator = separator
            Me.ShadowBase = shadowBase
            Me.TopVeilColor = topVeilColor
            Me.TopVeilAlpha = topVeilAlpha
            Me.CenterDensityColor = centerDensityColor
            Me.CenterDensityAlpha = centerDensityAlpha
            Me.SideFalloffColor = sideFalloffColor
            Me.SideFalloffAlpha = sideFalloffAlpha
            Me.BottomAnchorColor = bottomAnchorColor
            Me.BottomAnchorAlpha = bottomAnchorAlpha
            Me.TopInnerEdgeColor = topInnerEdgeColor
            Me.TopInnerEdgeAlpha = topInnerEdgeAlpha
            Me.TopInnerEdgeSoftColor = topInnerEdgeSoftColor
            Me.TopInnerEdgeSoftAlpha = topInnerEdgeSoftAlpha
            Me.BottomInnerEdgeColor = bottomInnerEdgeColor
            Me.BottomInnerEdgeAlpha = bottomInnerEdgeAlpha
            Me.BottomInnerEdgeSoftColor = bottomInnerEdgeSoftColor
            Me.BottomInnerEdgeSoftAlpha = bottomInnerEdgeSoftAlpha
        End Sub
    End Structure

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOMenuItemSurfaceTheme
        Friend ReadOnly FillTop As SKColor
        Friend ReadOnly FillBottom As SKColor
        Friend ReadOnly Border As SKColor
        Friend ReadOnly WashColor As SKColor
        Friend ReadOnly WashAlpha As Byte
        Friend ReadOnly InnerGlossColor As SKColor
        Friend ReadOnly InnerGlossAlpha As Byte
        Friend ReadOnly InnerGlossFadeT As Single
        Friend ReadOnly InnerInsetMul As Single
        Friend ReadOnly InnerRadMul As Single

        Friend Sub New(fillTop As SKColor, fillBottom As SKColor, border As SKColor, washColor As SKColor, washAlpha As Byte, innerGlossColor As SKColor, innerGlossAlpha As Byte, innerGlossFadeT As Single, innerInsetMul As Single, innerRadMul As Single)
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.Border = border
            Me.WashColor = washColor
            Me.WashAlpha = washAlpha
            Me.InnerGlossColor = innerGlossColor
            Me.InnerGlossAlpha = innerGlossAlpha
            Me.InnerGlossFadeT = innerGlossFadeT
            Me.InnerInsetMul = innerInsetMul
            Me.InnerRadMul = innerRadMul
        End Sub

        ''' <summary>
        ''' Produces a flat fill with no wash or gloss. FillTop and FillBottom get the same color,
        ''' so any blend between them is uniform, and both overlay layers get a transparent color
        ''' with alpha 0. The three Single values are still set to fixed defaults of 0.28, 0.08 and
        ''' 0.82, so code reading them gets those numbers rather than zero.
        ''' </summary>
        Friend Sub New(fill As SKColor, border As SKColor)
            FillTop = fill
            FillBottom = fill
            Me.Border = border
            WashColor = SKColors.Transparent
            WashAlpha = 0
            InnerGlossColor = SKColors.Transparent
            InnerGlossAlpha = 0
            InnerGlossFadeT = 0.28F
            InnerInsetMul = 0.08F
            InnerRadMul = 0.82F
        End Sub
    End Structure

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOMenuItemTextTheme
        Friend ReadOnly Text As SKColor
        Friend ReadOnly TextDisabled As SKColor
        Friend ReadOnly Icon As SKColor
        Friend ReadOnly IconMuted As SKColor

        Friend Sub New(text As SKColor, textDisabled As SKColor, icon As SKColor, iconMuted As SKColor)
            Me.Text = text
            Me.TextDisabled = textDisabled
            Me.Icon = icon
            Me.IconMuted = iconMuted
        End Sub
    End Structure
End Namespace
