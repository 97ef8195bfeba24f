' Internal kinds of diagnostics-dashboard metric, numbered implicitly 0 to 15 starting from
' RenderTime. Inserting a member shifts every later value, so stored numbers would change meaning.
Namespace ZenleNor.DiagnosticsDashboard

  Friend Enum DRAVOLIODiagnosticsDashboardMetricKind
    RenderTime
    RenderStageTime
    LayoutPasses
    ElementCount
    SlowFrames
    InvalidationRequests
    VirtualizedItemCount
    VirtualizedRealizedCount
    VirtualizationRealizationRatio
    VirtualizationMeasurementCount
    VirtualizationMeasurementCacheRequests
    BaselineBenchmarkReadiness
    BaselineBenchmarkEntryCount
    BaselineBenchmarkReadyEntryCount
    BaselineBenchmarkWarningCount
    BaselineBenchmarkFailedCount
  End Enum

End Namespace
