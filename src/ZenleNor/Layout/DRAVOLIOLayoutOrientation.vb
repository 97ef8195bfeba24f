' Two layout axes; an unset value reads as Vertical.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOLayoutOrientation
    Vertical = 0
    Horizontal = 1
End Enum
End Namespace
