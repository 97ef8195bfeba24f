' Density levels for a panel shell, Compact being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Rendering
Public Enum DRAVOLIOPanelShellDensity
    Compact
    Normal
    Comfortable
End Enum
End Namespace
