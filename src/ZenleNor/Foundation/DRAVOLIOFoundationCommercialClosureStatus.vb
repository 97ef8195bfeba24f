' Commercial closure outcome: Closed at 0, one blocking cause each from 1 to 5, and
' IncompleteEvidence at 6.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Foundation
Friend Enum DRAVOLIOFoundationCommercialClosureStatus
    Closed = 0
    BlockedByInventory = 1
    BlockedByLifecycle = 2
    BlockedByDiagnosticsOrRegression = 3
    BlockedByCompatibility = 4
    BlockedByDrift = 5
    IncompleteEvidence = 6
End Enum
End Namespace
