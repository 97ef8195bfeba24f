Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp
Imports JalriRex.Architecture

Namespace JalriRex.General
''' <summary>
''' In a default value both FillEnabled and RingEnabled are False and both colors are transparent
''' black.
''' </summary>
Friend Structure InteractionOverlaySpec
    Public FillEnabled As Boolean
    Public RingEnabled As Boolean
    Public Fill As SKColor
    Public Ring As SKColor
    Public FillBlendMode As SKBlendMode
    Public ExtraFillInsetPx As Single
    Public ExtraRingInsetPx As Single
    Public Shape As InteractionOverlayShape
    ''' <summary>
    ''' This field uses MelneZaState, not the InteractionState enum in this namespace.
    ''' </summary>
    Public State As MelneZaState
End Structure
End Namespace
