' Public color slot choice, Primary 0 or Secondary 1.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

Public Enum DRAVOLIOColorPickerSlot
    Primary = 0
    Secondary = 1
End Enum

End Namespace
