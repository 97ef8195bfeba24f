' Command binding lifecycle states, explicitly numbered 0 to 3, with Active first.
Option Strict On

Namespace ZenleNor.CommandActions

Friend Enum DRAVOLIOCommandBindingLifecycleStatus
    Active = 0
    Released = 1
    TargetUnavailable = 2
    EvidenceOnly = 3
End Enum

End Namespace
