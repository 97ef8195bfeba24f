Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
''' <summary>
''' Unlike DRAVOLIOControlDensity, Default is zero here.
''' </summary>
Public Enum DRAVOLIOSizeIntentKind
    [Default] = 0
    Compact = 1
    Large = 2
    FillWidth = 3
    HugContent = 4
End Enum
End Namespace
