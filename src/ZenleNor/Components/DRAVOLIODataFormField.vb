' Public field kind and field state enums for a data form; both start at 0 (Text, Normal), and
' Custom stands apart at 99.
Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIODataFormFieldKind
    Text = 0
    Number = 1
    Selection = 2
    Toggle = 3
    [Date] = 4
    DateRange = 5
    Tags = 6
    Custom = 99
End Enum

Public Enum DRAVOLIODataFormFieldState
    Normal = 0
    Required = 1
    Success = 2
    Warning = 3
    [Error] = 4
    Disabled = 5
    [ReadOnly] = 6
End Enum

End Namespace
