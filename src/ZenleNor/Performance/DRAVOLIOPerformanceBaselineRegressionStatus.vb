' Baseline comparison outcomes: NotCompared at 0 and WithinTolerance at 1, then two regression
' grades, then four evidence or mapping gaps.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceBaselineRegressionStatus
    NotCompared = 0
    WithinTolerance = 1
    WarningRegression = 2
    FailedRegression = 3
    IncompleteEvidence = 4
    MissingBaselineEntry = 5
    MissingCurrentEntry = 6
    IncompatibleScenarioMapping = 7
End Enum
End Namespace
