' Outcome codes for a control-system flow closure; an unset value reads as Closed.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Foundation
Friend Enum DRAVOLIOControlSystemFlowClosureStatus
    Closed = 0
    MissingOwnerGateway = 1
    MissingConsumerFlow = 2
    ParallelPathDetected = 3
    IncompleteEvidence = 4
End Enum
End Namespace
