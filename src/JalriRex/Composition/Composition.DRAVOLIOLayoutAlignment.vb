' Alignment choices for layout: Start, Center, End and Stretch.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Composition
Public Enum DRAVOLIOLayoutAlignment
    Start
    Center
    [End]
    Stretch
End Enum
End Namespace
