' Actions a preview toolbar can trigger; None means no action.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Friend Enum PreviewAction
    None
    RotateLeft
    RotateRight
    ZoomIn
    ZoomOut
    Reset
    Expand
End Enum
End Namespace
