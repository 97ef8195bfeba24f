' Public window presentation enums, a profile kind, a shadow mode and a startup placement, each
' explicitly numbered from 0.
Option Strict On
Option Explicit On



Namespace ZenleNor.Application


Public Enum DRAVOLIOWindowPresentationProfileKind
    Compact = 0
    Standard = 1
    Spacious = 2
    Productive = 3
    Immersive = 4
    Utility = 5
End Enum

Public Enum DRAVOLIOWindowShadowMode
    ''' <summary>
    ''' SystemDwm is 0, so an unassigned shadow mode reads SystemDwm.
    ''' </summary>
    SystemDwm = 0
    Classic = 1
    PopupSafe = 2
End Enum

Public Enum DRAVOLIOWindowStartupPlacement
    Auto = 0
    CenterOnScreen = 1
    RestoreUserChoice = 2
    PreserveCurrent = 3
    Maximized = 4
End Enum

End Namespace
