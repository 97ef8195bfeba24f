' Float layer levels numbered 1 to 4; zero, the default, names no member.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Public Enum DRAVOLIOFloatLayerLevel
    Passive = 1
    Interactive = 2
    Modal = 3
    SystemCritical = 4
End Enum
End Namespace
