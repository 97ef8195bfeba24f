' Pass 0, Warning 1 and Fail 2; an unset verdict reads as Pass.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceScenarioVerdict
    Pass = 0
    Warning = 1
    Fail = 2
End Enum
End Namespace
