' Surface layout kinds, from PanelShell 0 through ColorPicker 3.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSurfaceLayoutKind
    PanelShell = 0
    Card = 1
    GroupBox = 2
    ColorPicker = 3
End Enum
End Namespace
