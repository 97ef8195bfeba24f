' Metric card readiness: Ready 0, four BlockedBy members 1 to 4, IncompleteEvidence 5.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOMetricCardReadinessStatus
    Ready = 0
    BlockedByMetricStorageLeak
    BlockedByAnalyticsCollectionLeak
    BlockedByTelemetryRefreshLoop
    BlockedByChartEngineLeak
    IncompleteEvidence
End Enum

End Namespace
