' Intent of an interaction, Normal or Danger; Normal is zero.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.General
Friend Enum InteractionIntent
    Normal
    Danger
End Enum
End Namespace
