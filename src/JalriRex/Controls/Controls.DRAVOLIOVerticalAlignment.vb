' Vertical alignment options Top, Center and Bottom, with Top as the default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Public Enum DRAVOLIOVerticalAlignment
    Top
    Center
    Bottom
End Enum
End Namespace
