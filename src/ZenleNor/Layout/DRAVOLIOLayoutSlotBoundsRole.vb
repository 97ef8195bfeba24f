' Roles that a slot's bounds can serve, from Outer at 0 through FloatAnchor at 5.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOLayoutSlotBoundsRole
    Outer = 0
    Visual = 1
    Content = 2
    Hit = 3
    Focus = 4
    FloatAnchor = 5
End Enum
End Namespace
