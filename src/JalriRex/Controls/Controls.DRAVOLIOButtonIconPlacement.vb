' Where a button places its icon: left, right, top or bottom.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Public Enum DRAVOLIOButtonIconPlacement
    Left
    Right
    Top
    Bottom
End Enum
End Namespace
