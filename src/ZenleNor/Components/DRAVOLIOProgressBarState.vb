' Progress bar states: Normal 0, Success 1, Warning 2, Danger 3.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

Public Enum DRAVOLIOProgressBarState
    Normal = 0
    Success = 1
    Warning = 2
    Danger = 3
End Enum

End Namespace
