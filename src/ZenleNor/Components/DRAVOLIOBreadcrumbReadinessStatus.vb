' Breadcrumb readiness: Ready 0, three Missing policies 1 to 3, two BlockedBy paths 4 and 5.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOBreadcrumbReadinessStatus
    Ready = 0
    MissingPathPolicy
    MissingOverflowPolicy
    MissingRtlPolicy
    BlockedByRouterOrHistoryPath
    BlockedByMenuOrPopupPath
End Enum

End Namespace
