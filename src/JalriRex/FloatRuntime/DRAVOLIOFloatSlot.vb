' Slots a float can occupy, MainModal being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Public Enum DRAVOLIOFloatSlot
    MainModal
    Popup
    Tooltip
    Adorner
    System
End Enum
End Namespace
