' Three side sizes, Compact (0), Default (1) and Wide (2); an unassigned value reads Compact.
Option Strict On
Option Explicit On

Imports ZenleNor.Components


Namespace ZenleNor.Application

Public Enum DRAVOLIOApplicationSurfaceSideSize As Integer
    Compact = 0
    [Default] = 1
    Wide = 2
End Enum

End Namespace
