' A flat surface chrome palette of SKColor values: header top, mid and bottom colors plus a sheen
' and a separator, five text roles, three shadow layers, two divider tones and a glow. Two integer
' strengths sit among the colors and are the only members that are not colors.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASSurfaceChromeTheme
        ReadOnly Property HeaderTop As SkiaSharp.SKColor
        ReadOnly Property HeaderMid As SkiaSharp.SKColor
        ReadOnly Property HeaderBottom As SkiaSharp.SKColor
        ReadOnly Property HeaderSheen As SkiaSharp.SKColor
        ReadOnly Property HeaderSeparator As SkiaSharp.SKColor
        ReadOnly Property TextTitle As SkiaSharp.SKColor
        ReadOnly Property TextSubtitle As SkiaSharp.SKColor
        ReadOnly Property TextIcon As SkiaSharp.SKColor
        ReadOnly Property TextDetail As SkiaSharp.SKColor
        ReadOnly Property TextAccent As SkiaSharp.SKColor
        ReadOnly Property ShadowBase As SkiaSharp.SKColor
        ReadOnly Property ShadowAmbient As SkiaSharp.SKColor
        ReadOnly Property ShadowContact As SkiaSharp.SKColor
        ''' <summary>
        ''' Both strengths are plain Integer values, and this contract enforces no range on them, so
        ''' implementers and callers must agree on the scale themselves.
        ''' </summary>
        ReadOnly Property DefaultBorderStrength As Integer
        ReadOnly Property DefaultSurfaceStrength As Integer
        ReadOnly Property DividerLight As SkiaSharp.SKColor
        ReadOnly Property DividerDark As SkiaSharp.SKColor
        ReadOnly Property Glow As SkiaSharp.SKColor
    End Interface
End Namespace
