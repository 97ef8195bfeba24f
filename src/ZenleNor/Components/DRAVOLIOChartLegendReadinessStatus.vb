' Chart legend readiness: Ready 0, IncompleteEvidence 1, then five BlockedBy members numbered 2 to
' 6.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOChartLegendReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByChartRendererLeak
    BlockedByAnalyticsLeak
    BlockedByProviderLeak
    BlockedByStorageLeak
    BlockedByMouseFocusRingLeak
End Enum

End Namespace
