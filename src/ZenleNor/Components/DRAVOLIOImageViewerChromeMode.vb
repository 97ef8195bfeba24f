' Viewer chrome modes; AutoHide is 0, so an unassigned mode reads AutoHide.
Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIOImageViewerChromeMode
    AutoHide = 0
    Pinned = 1
    Hidden = 2
End Enum

End Namespace
