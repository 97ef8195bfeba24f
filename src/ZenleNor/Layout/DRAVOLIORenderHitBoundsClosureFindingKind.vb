' Closure finding kinds 0 to 5 and severities from Info 0 to Error 2; Error is bracketed because
' it is a Visual Basic keyword.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIORenderHitBoundsClosureFindingKind
    ControlBaseRouteOwnership = 0
    SlotSemanticBounds = 1
    HitBoundsRouting = 2
    ClipBoundsRouting = 3
    RenderBoundsRouting = 4
    ComponentOverrideInventory = 5
End Enum

Friend Enum DRAVOLIORenderHitBoundsClosureFindingSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
