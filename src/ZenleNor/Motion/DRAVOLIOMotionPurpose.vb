Option Strict On
Option Explicit On

Namespace ZenleNor.Motion
''' <summary>
''' None takes zero, which puts each shared name one higher than in DRAVOLIOMotionConsumerKind.
''' </summary>
Friend Enum DRAVOLIOMotionPurpose
    None = 0
    HoverFeedback = 1
    PressFeedback = 2
    FloatTransition = 3
    SelectionMovement = 4
    FocusTransition = 5
    ValueFeedback = 6
End Enum
End Namespace
