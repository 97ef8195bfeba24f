' Property grid readiness, in which Unknown is 0 and Ready is 1, so an unassigned status reads
' Unknown.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOPropertyGridReadinessStatus
    Unknown = 0
    Ready
    MissingFoundation
    MissingRenderer
    MissingControlRoute
    BlockedByParallelPath
    NotReady
End Enum

End Namespace
