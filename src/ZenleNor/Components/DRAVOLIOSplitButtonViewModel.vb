' Split button segment (None 0, Main, Menu) and a pair of Main and Menu SKRects.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Components

Friend Enum DRAVOLIOSplitButtonSegment
    None = 0
    Main = 1
    Menu = 2
End Enum

Friend Structure DRAVOLIOSplitButtonSegmentRects
    Friend Main As SKRect
    Friend Menu As SKRect
End Structure

End Namespace
