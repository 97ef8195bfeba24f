' Bundles six SkiaSharp colors into one palette whose read-only fields are set once by the
' constructor and cannot change afterward.
Namespace ZenleNor.Rendering
Friend NotInheritable Class DRAVOLIOSurfaceMaterialPalette
    Friend ReadOnly Top As SkiaSharp.SKColor
    Friend ReadOnly Mid As SkiaSharp.SKColor
    Friend ReadOnly Bottom As SkiaSharp.SKColor
    Friend ReadOnly Accent As SkiaSharp.SKColor
    Friend ReadOnly Line As SkiaSharp.SKColor
    Friend ReadOnly Glow As SkiaSharp.SKColor

    ''' <summary>
    ''' All six parameters share one type, so arguments passed in the wrong order compile but assign
    ''' the wrong colors.
    ''' </summary>
    Friend Sub New(top As SkiaSharp.SKColor,
                   mid As SkiaSharp.SKColor,
                   bottom As SkiaSharp.SKColor,
                   accent As SkiaSharp.SKColor,
                   line As SkiaSharp.SKColor,
                   glow As SkiaSharp.SKColor)
        Me.Top = top
        Me.Mid = mid
        Me.Bottom = bottom
        Me.Accent = accent
        Me.Line = line
        Me.Glow = glow
    End Sub
End Class
End Namespace
