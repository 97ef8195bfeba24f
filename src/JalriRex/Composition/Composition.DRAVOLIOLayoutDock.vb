' Dock positions for layout: the four edges and Center.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Composition
Public Enum DRAVOLIOLayoutDock
    Top
    Bottom
    Left
    Right
    Center
End Enum
End Namespace
