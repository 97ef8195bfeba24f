' Header sizes for a panel shell, from None up to Hero.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Rendering
Public Enum DRAVOLIOPanelShellHeaderSize
    None
    Thin
    Compact
    Normal
    Comfortable
    Hero
End Enum
End Namespace
