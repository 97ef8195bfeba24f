' Outcomes of invoking a command, from Executed 0 to Failed 4.
Option Strict On

Namespace ZenleNor.CommandActions

Friend Enum DRAVOLIOCommandInvocationStatus
    Executed = 0
    Disabled
    Missing
    NoShortcutMatch
    Failed
End Enum

End Namespace
