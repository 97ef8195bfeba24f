Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
''' <summary>
''' Names shared with DRAVOLIOPerformanceScenarioKind have different numbers here. For example,
''' DataGridScroll is 0 here and 5 there.
''' </summary>
Friend Enum DRAVOLIOPerformanceBaselineBenchmarkKind
    DataGridScroll = 0
    TileBoxSelection = 1
    TileBoxScroll = 2
    VirtualizationJump = 3
    ThemeSwitch = 4
End Enum
End Namespace
