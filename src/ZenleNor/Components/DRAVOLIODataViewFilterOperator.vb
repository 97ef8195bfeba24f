Option Strict On

Namespace ZenleNor.Components

''' <summary>
''' Contains is 0 here but 2 in DRAVOLIOFilterOperator, so casting between the two enums mismatches
''' operators.
''' </summary>
Friend Enum DRAVOLIODataViewFilterOperator
    Contains = 0
    Equals
    NotEquals
    GreaterThan
    GreaterThanOrEqual
    LessThan
    LessThanOrEqual
End Enum

End Namespace
