Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
''' <summary>
''' Generic is zero. Shared names have different numbers than in
''' DRAVOLIOPerformanceBaselineBenchmarkKind. For example, ThemeSwitch is 11 here and 4 there.
''' </summary>
Friend Enum DRAVOLIOPerformanceScenarioKind
    Generic = 0
    TileBoxSelection = 1
    TileBoxScroll = 2
    DropDownOpen = 3
    ComboBoxScroll = 4
    DataGridScroll = 5
    TextInputTyping = 6
    FileExplorerLoad = 7
    VirtualizationJump = 8
    TopBarMenuMorph = 9
    MotionTransition = 10
    ThemeSwitch = 11
    ''' <summary>
    ''' None and Unknown name the unset kind, the same value as Generic.
    ''' </summary>
    None = Generic
    Unknown = Generic
End Enum
End Namespace
