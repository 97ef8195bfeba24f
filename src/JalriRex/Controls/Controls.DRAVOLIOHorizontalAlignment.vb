' Horizontal alignment options Left, Center and Right, with Left as the default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Public Enum DRAVOLIOHorizontalAlignment
    Left
    Center
    Right
End Enum
End Namespace
