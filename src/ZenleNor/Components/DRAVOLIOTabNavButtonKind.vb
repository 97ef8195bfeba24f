' Tab navigation button kind: None 0, LeftButton 1, RightButton 2.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Components

Friend Enum DRAVOLIOTabNavButtonKind
    None = 0
    LeftButton
    RightButton
End Enum

End Namespace
