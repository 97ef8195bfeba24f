' Parts of a panel shell that a hit test can report, None meaning no part.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Rendering
Friend Enum DRAVOLIOPanelShellHitTarget
    None
    Header
    CloseButton
    Content
End Enum
End Namespace
