' Four arrow directions for icons; an unset value reads as Left.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Icons
    Friend Enum DRAVOLIOIconArrowDirection
        Left = 0
        Right = 1
        Up = 2
        Down = 3
    End Enum
End Namespace
