' Three motion preference levels, rising from FullMotion 0 to DisableNonEssentialMotion 2.
Option Strict On
Option Explicit On

Namespace ZenleNor.Motion
    Friend Enum DRAVOLIOMotionReducedMotionMode
        FullMotion = 0
        PreferReducedMotion = 1
        DisableNonEssentialMotion = 2
    End Enum
End Namespace
