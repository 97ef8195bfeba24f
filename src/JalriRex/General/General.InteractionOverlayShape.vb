' Shapes an interaction overlay can take, Closed being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.General
Friend Enum InteractionOverlayShape
    Closed
    OpenSides
    OpenTop
    OpenBottom
    SegmentLeft
    SegmentMiddle
    SegmentRight
End Enum
End Namespace
