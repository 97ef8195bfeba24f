' Corners where toasts can be placed; BottomRight is zero, so it is the default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Public Enum DRAVOLIOToastPlacement
    BottomRight
    BottomLeft
    TopRight
    TopLeft
End Enum
End Namespace
