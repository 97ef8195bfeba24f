' Whether a hidden layout item gives up its space or keeps it reserved.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Composition
Public Enum DRAVOLIOLayoutVisibilityPolicy
    HiddenDoesNotTakeSpace
    ReserveSpaceWhenHidden
End Enum
End Namespace
