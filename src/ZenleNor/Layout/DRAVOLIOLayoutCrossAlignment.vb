Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
''' <summary>
''' Start, Center and End match DRAVOLIOLayoutMainAlignment by number. Stretch has no counterpart
''' there.
''' </summary>
Friend Enum DRAVOLIOLayoutCrossAlignment
    Start = 0
    Center = 1
    [End] = 2
    Stretch = 3
End Enum
End Namespace
