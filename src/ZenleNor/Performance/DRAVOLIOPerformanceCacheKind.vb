' Cache categories. Generic is 0, and the six named caches follow from 1 to 6.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceCacheKind
    Generic = 0
    TopBarStatic = 1
    IconResolver = 2
    VirtualizationMeasurement = 3
    DataGridColumnViewport = 4
    DataGridSummary = 5
    TextInputLayout = 6
End Enum
End Namespace
