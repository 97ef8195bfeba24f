' Source contract states. Closed is 0, so an unset status reads as Closed.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutSourceContractStatus
    Closed = 0
    EngineOwned = 1
    CompatibilityAllowed = 2
    PendingReview = 3
End Enum
End Namespace
