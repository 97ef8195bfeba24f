' Pairs an item index with its pixel rectangle inside a toolbar layout.
Imports SkiaSharp

Namespace ZenleNor.Components

  Friend Structure DRAVOLIOToolbarLayoutSlot

    Friend ItemIndex As Integer

    Friend RectPx As SKRect

  End Structure

End Namespace
