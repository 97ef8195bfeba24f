' Normal, Regular, Expanded and Default all equal Full (0), and the modes then step down to
' Collapsed at 4.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOResponsiveLayoutMode
    Full = 0
    Normal = Full
    Regular = Full
    Expanded = Full
    [Default] = Full
    Dense = 1
    Compact = 2
    Minimal = 3
    Collapsed = 4
End Enum
End Namespace
