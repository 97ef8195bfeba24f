' A flat set of nine SkiaSharp colors named by purpose rather than by control: status tones, muted
' and disabled states, strong focus, soft selection and a navigation accent. Unlike the grouped
' control themes, each property returns an SKColor value directly and has no sub-theme object.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASSemanticTheme
        ReadOnly Property Success As SkiaSharp.SKColor
        ReadOnly Property Warning As SkiaSharp.SKColor
        ReadOnly Property Danger As SkiaSharp.SKColor
        ReadOnly Property Info As SkiaSharp.SKColor
        ReadOnly Property Muted As SkiaSharp.SKColor
        ReadOnly Property Disabled As SkiaSharp.SKColor
        ReadOnly Property FocusStrong As SkiaSharp.SKColor
        ReadOnly Property SelectionSoft As SkiaSharp.SKColor
        ReadOnly Property NavigationAccent As SkiaSharp.SKColor
    End Interface
End Namespace
