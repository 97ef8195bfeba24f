' Public glyph kinds for selector items, explicitly numbered from All (0) to Unsorted (9).
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

Public Enum DRAVOLIOSelectorItemGlyphKind
    All = 0
    UI = 1
    Files = 2
    Media = 3
    Communication = 4
    Security = 5
    Network = 6
    Devices = 7
    System = 8
    Unsorted = 9
End Enum

End Namespace
