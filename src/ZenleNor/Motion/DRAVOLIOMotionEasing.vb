Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Motion
''' <summary>
''' Same names and numbers as DRAVOLIOFloatEasing.
''' </summary>
Friend Enum DRAVOLIOMotionEasing
    Linear = 0
    Standard = 1
    Emphasized = 2
    Decelerate = 3
    Accelerate = 4
End Enum
End Namespace
