' Roles a layout surface can play. Unknown is 0, so an unset role reads as Unknown.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOLayoutSurfaceRole
    Unknown = 0
    Dialog = 1
    PanelShell = 2
    FilePicker = 3
    Toast = 4
    DropDown = 5
    Popup = 6
    Card = 7
    Control = 8
End Enum
End Namespace
