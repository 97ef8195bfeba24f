Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
''' <summary>
''' TouchFriendly is 4 here but 3 in DRAVOLIOControlDensity, so converting by number does not
''' preserve names.
''' </summary>
Public Enum DRAVOLIOSizeProfileKind
    Compact = 0
    [Default] = 1
    Comfortable = 2
    Large = 3
    TouchFriendly = 4
End Enum
End Namespace
