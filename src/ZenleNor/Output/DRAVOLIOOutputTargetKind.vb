' Public target kinds: Memory 0, File 1 and Directory 2.
Option Strict On
Option Explicit On

Namespace ZenleNor.Output
Public Enum DRAVOLIOOutputTargetKind
    Memory = 0
    File = 1
    Directory = 2
End Enum
End Namespace
