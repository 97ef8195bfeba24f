' Inventory check outcome. Complete is 0, so an unset field reads as complete, and each Missing
' member names one gap.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Foundation
Friend Enum DRAVOLIOFoundationSystemInventoryStatus
    Complete = 0
    MissingFoundationGate = 1
    MissingEvidenceReport = 2
    MissingCommercialProtection = 3
    MissingHarnessProtection = 4
    Incomplete = 5
End Enum
End Namespace
