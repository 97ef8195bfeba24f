' Command bar readiness, in which Unknown is 0 and Ready is 1, so an unassigned status reads
' Unknown rather than Ready.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOCommandBarPremiumReadinessStatus
    Unknown = 0
    Ready = 1
    MissingToolbarOwner
    MissingApplicationGateway
    MissingPremiumProfile
    ParallelCommandBarWrapperDetected
    Incomplete
End Enum

End Namespace
