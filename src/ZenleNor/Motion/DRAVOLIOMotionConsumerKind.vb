Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Motion
''' <summary>
''' HoverFeedback is 0 here but 1 in DRAVOLIOMotionPurpose. The shared names differ by one between
''' the two enums.
''' </summary>
Friend Enum DRAVOLIOMotionConsumerKind
    HoverFeedback = 0
    PressFeedback = 1
    FloatTransition = 2
    SelectionMovement = 3
    FocusTransition = 4
End Enum
End Namespace
