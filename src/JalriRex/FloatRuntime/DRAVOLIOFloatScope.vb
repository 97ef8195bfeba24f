' Scopes a float can belong to, Global being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Public Enum DRAVOLIOFloatScope
    [Global]
    Owner
    ParentFloat
    Control
End Enum
End Namespace
