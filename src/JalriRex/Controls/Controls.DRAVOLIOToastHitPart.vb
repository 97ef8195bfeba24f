' Parts of a toast that a hit test can report; None means no part.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Friend Enum DRAVOLIOToastHitPart
    None
    Body
    ActionButton
    CloseButton
End Enum
End Namespace
