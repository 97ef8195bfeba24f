' Layout kind, selection mode and size preset for a selection panel, numbered implicitly, so each
' first member (Auto, Multiple, Default) is the zero value.
Option Strict On

Imports SkiaSharp


Namespace ZenleNor.Application

Friend Enum DRAVOLIOSelectionPanelLayoutKind
    Auto
    List
    Grid
End Enum

Friend Enum DRAVOLIOSelectionPanelSelectionMode
    Multiple
    [Single]
End Enum

Friend Enum DRAVOLIOSelectionPanelSizePreset
    [Default]
    Compact
    DialogLarge
    Wide
End Enum

End Namespace
