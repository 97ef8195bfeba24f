' Property grid value kinds. Unknown is 0, so an unset kind reads as Unknown.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.PropertyGrid
Friend Enum DRAVOLIOPropertyGridValueKind
    Unknown = 0
    Text = 1
    BooleanValue = 2
    Number = 3
    EnumValue = 4
    DateTimeText = 5
    ObjectText = 6
End Enum
End Namespace
