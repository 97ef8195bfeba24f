Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Motion
''' <summary>
''' None is zero and is the value of a token that was never set.
''' </summary>
Friend Enum DRAVOLIOMotionTokenId
    None = 0
    HoverEnter = 1
    HoverExit = 2
    PressDown = 3
    PressRelease = 4
    FloatOpen = 5
    FloatClose = 6
    SelectionMove = 7
    FocusIn = 8
    FocusOut = 9
    ValueChange = 10
    MenuButtonMorph = 11
    ' Menus open and close with the float transition tokens.
    MenuOpen = FloatOpen
    MenuClose = FloatClose
End Enum
End Namespace
