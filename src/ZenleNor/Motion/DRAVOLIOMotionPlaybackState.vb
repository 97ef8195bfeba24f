' Playback states; Idle is 0, the value an unset field holds.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Motion
Friend Enum DRAVOLIOMotionPlaybackState
    Idle = 0
    Running = 1
    Completed = 2
    Cancelled = 3
End Enum
End Namespace
