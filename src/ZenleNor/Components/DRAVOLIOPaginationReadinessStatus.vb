' Pagination readiness: Ready 0, three Missing policies 1 to 3, two BlockedBy members 4 and 5.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOPaginationReadinessStatus
    Ready = 0
    MissingNavigationPolicy
    MissingBoundaryPolicy
    MissingRtlPolicy
    BlockedByDataPagerAdapter
    BlockedByVirtualizationOwner
End Enum

End Namespace
