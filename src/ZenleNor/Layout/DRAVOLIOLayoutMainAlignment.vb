Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
''' <summary>
''' Same numbers as the first three members of DRAVOLIOLayoutCrossAlignment.
''' </summary>
Friend Enum DRAVOLIOLayoutMainAlignment
    Start = 0
    Center = 1
    [End] = 2
End Enum
End Namespace
