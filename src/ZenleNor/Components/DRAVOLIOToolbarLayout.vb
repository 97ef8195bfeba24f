' Holds a toolbar layout as the bar's pixel rectangle plus an array of slots. Slots stays Nothing
' until it is assigned.
Imports SkiaSharp

Namespace ZenleNor.Components

  Friend Structure DRAVOLIOToolbarLayout
    Friend BarRectPx As SKRect
    Friend Slots() As DRAVOLIOToolbarLayoutSlot
  End Structure

End Namespace
