' Arrow directions for icons, Left being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
Friend Enum DRAVOLIOIconArrowDirection
    Left
    Right
    Up
    Down
End Enum
End Namespace
