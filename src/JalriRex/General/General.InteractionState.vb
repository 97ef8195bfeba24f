' Interaction states a control can be in, Normal being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.General
Friend Enum InteractionState
    Normal
    Hover
    Pressed
    Selected
    Focused
    Disabled
End Enum
End Namespace
