' Where a float is placed: centered, fullscreen, docked to an edge, or anchored beside a target.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Public Enum DRAVOLIOFloatPlacement
    Center
    Fullscreen

    DockLeft
    DockRight
    DockTop
    DockBottom

    AnchorBelow
    AnchorAbove
    AnchorLeft
    AnchorRight
End Enum
End Namespace
