' Public density levels. Touch and Large are second names for TouchFriendly (3) and Comfortable
' (2).
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Public Enum DRAVOLIOControlDensity
    Compact = 0
    [Default] = 1
    Comfortable = 2
    TouchFriendly = 3
    Touch = TouchFriendly
    Large = Comfortable
End Enum
End Namespace
