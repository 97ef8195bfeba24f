' Public filter operators numbered from Equals (0) to IsNotEmpty (10); Contains is 2.
Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIOFilterOperator
    Equals = 0
    NotEquals
    Contains
    StartsWith
    EndsWith
    GreaterThan
    GreaterOrEqual
    LessThan
    LessOrEqual
    IsEmpty
    IsNotEmpty
End Enum

End Namespace
