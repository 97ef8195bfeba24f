' The members carry no explicit numbers, so Intrinsic is 0, EqualWidth is 1 and EqualSize is 2.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOLayoutGroupSizingMode
    Intrinsic
    EqualWidth
    EqualSize
End Enum
End Namespace
