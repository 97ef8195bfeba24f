' Integration outcome codes: Closed at 0, four blocking causes from 1 to 4, and IncompleteEvidence
' at 5.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Foundation
Friend Enum DRAVOLIORecentBusinessUiIntegrationStatus
    Closed = 0
    BlockedByArchitectureProfiles = 1
    BlockedByOwnerSystemReadiness = 2
    BlockedByEvidenceChain = 3
    BlockedByParallelPath = 4
    IncompleteEvidence = 5
End Enum
End Namespace
