' Consumption states. Locked is 0, so an unset field reads as Locked.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOResponsiveLayoutConsumptionStatus
    Locked = 0
    ProofOnly = 1
    NeedsWork = 2
    Pending = 3
End Enum
End Namespace
