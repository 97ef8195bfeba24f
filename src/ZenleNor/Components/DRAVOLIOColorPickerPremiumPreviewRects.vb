' Primary and secondary preview SKRects with a GapPx value; a default instance has empty rects,
' zero gap and IsValid False.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Components

Friend Structure DRAVOLIOColorPickerPremiumPreviewRects
    Friend PrimaryRect As SKRect
    Friend SecondaryRect As SKRect
    Friend GapPx As Single
    Friend IsValid As Boolean
End Structure

End Namespace
