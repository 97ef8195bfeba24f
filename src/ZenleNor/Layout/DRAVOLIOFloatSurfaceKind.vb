' Kinds of float surface, from DropDownMenu at 0 to FileExplorer at 6.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOFloatSurfaceKind
    DropDownMenu = 0
    DropDownList = 1
    Tooltip = 2
    ToastStack = 3
    MessageBox = 4
    FilePicker = 5
    FileExplorer = 6
End Enum
End Namespace
