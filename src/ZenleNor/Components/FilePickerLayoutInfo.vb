' Nine SKRect regions of a file picker layout, running from content and title bar through browser,
' file name label and box, to footer and buttons bar; a default instance has every rectangle
' empty.
Option Strict On

Namespace ZenleNor.Components

Friend Structure FilePickerLayoutInfo
    Friend ContentRect As SkiaSharp.SKRect
    Friend TitleBarRect As SkiaSharp.SKRect
    Friend NavigationBarRect As SkiaSharp.SKRect
    Friend BrowserRect As SkiaSharp.SKRect
    Friend FileNameLabelRect As SkiaSharp.SKRect
    Friend FileNameBoxRect As SkiaSharp.SKRect
    Friend FooterVisualRect As SkiaSharp.SKRect
    Friend ButtonsBarRect As SkiaSharp.SKRect
    Friend FooterLabelRect As SkiaSharp.SKRect
End Structure

End Namespace
