Option Strict On
Option Explicit On

Namespace ZenleNor.General
''' <summary>
''' Normal is zero and is the default. Each member is a single value, not a flag, so one value holds
''' only one state.
''' </summary>
Friend Enum DRAVOLIOVisualInteractionState
    Normal = 0
    Hover = 1
    Pressed = 2
    Selected = 3
    Focused = 4
    Disabled = 5
End Enum

''' <summary>
''' Normal is zero, so an intent that was never set reads as Normal.
''' </summary>
Friend Enum DRAVOLIOVisualInteractionIntent
    Normal = 0
    Danger = 1
    ' Alias of Normal, the name button policy uses.
    Neutral = Normal
End Enum
End Namespace
