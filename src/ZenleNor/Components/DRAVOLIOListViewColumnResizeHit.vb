' Column resize hit holding a ColumnIndex and a GripRectPx; a default instance has index 0 and
' IsValid False, so IsValid, not the index, marks a real hit.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Components

Friend Structure DRAVOLIOListViewColumnResizeHit
    Friend ColumnIndex As Integer
    Friend GripRectPx As SKRect
    Friend IsValid As Boolean
End Structure

End Namespace
