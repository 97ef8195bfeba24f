' Two background palettes, Default (0) and Secondary (1); an unassigned value reads Default.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOBackgroundPalette
    [Default] = 0
    Secondary = 1
End Enum

End Namespace
