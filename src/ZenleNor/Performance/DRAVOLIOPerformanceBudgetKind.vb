' Budget categories, from Frame 0 through ConsumerPressure 8; an unset value reads as Frame.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceBudgetKind
    Frame = 0
    MotionClock = 1
    RenderStage = 2
    Scheduler = 3
    Cache = 4
    AsyncLoad = 5
    Virtualization = 6
    NativeControlSync = 7
    ConsumerPressure = 8
End Enum
End Namespace
