' Public spacing steps, rising from None at 0 to Spacious at 5.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Public Enum DRAVOLIOLayoutSpacing
    None = 0
    Tight = 1
    Small = 2
    Medium = 3
    Large = 4
    Spacious = 5
End Enum
End Namespace
