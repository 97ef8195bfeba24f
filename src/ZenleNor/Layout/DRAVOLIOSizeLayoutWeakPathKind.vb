' Kinds of weak layout path, 0 to 5; an unset field reads as CompositionParticipantFallback.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutWeakPathKind
    CompositionParticipantFallback = 0
    IntrinsicFallbackRegistry = 1
    FloatSurfaceFallback = 2
    PopupAnchorFallback = 3
    LocalPlacementContext = 4
    SourceAuditCoverage = 5
End Enum
End Namespace
