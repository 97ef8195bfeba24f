Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
''' <summary>
''' Same names and numbers as DRAVOLIOSizeLayoutWeakPathStatus. Closed is zero.
''' </summary>
Friend Enum DRAVOLIOSizeLayoutBypassStatus
    Closed = 0
    EngineOwned = 1
    CompatibilityOnly = 2
    PendingReview = 3
End Enum
End Namespace
