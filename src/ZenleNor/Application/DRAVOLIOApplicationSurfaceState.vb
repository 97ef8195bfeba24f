' Six surface states numbered 0 to 5; an unassigned value reads Requested.
Option Strict On
Option Explicit On

Imports ZenleNor.Components


Namespace ZenleNor.Application


Public Enum DRAVOLIOApplicationSurfaceState As Integer
    Requested = 0
    Opening = 1
    Open = 2
    Closing = 3
    Closed = 4
    Disposed = 5
End Enum

End Namespace
