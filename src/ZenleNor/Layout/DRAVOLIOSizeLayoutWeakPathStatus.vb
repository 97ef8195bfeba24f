Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
''' <summary>
''' Same names and numbers as DRAVOLIOSizeLayoutBypassStatus.
''' </summary>
Friend Enum DRAVOLIOSizeLayoutWeakPathStatus
    Closed = 0
    EngineOwned = 1
    CompatibilityOnly = 2
    PendingReview = 3
End Enum
End Namespace
