' Describes how one interaction overlay is painted: an optional fill and an optional ring, each
' switched on by its own flag and given its own Skia colour and extra pixel inset, plus a blend
' mode for the fill, an outline shape and a state. A default instance has both flags False and
' Shape set to Closed.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports System
Imports ZenleNor.Architecture

Namespace ZenleNor.General
Friend Enum DRAVOLIOVisualInteractionOverlayShape
    Closed = 0
    OpenSides = 1
    OpenTop = 2
    OpenBottom = 3
    SegmentLeft = 4
    SegmentMiddle = 5
    SegmentRight = 6
End Enum

Friend Structure DRAVOLIOVisualInteractionOverlaySpec
    Friend FillEnabled As Boolean
    Friend RingEnabled As Boolean
    Friend Fill As SKColor
    Friend Ring As SKColor
    Friend FillBlendMode As SKBlendMode
    Friend ExtraFillInsetPx As Single
    Friend ExtraRingInsetPx As Single
    Friend Shape As DRAVOLIOVisualInteractionOverlayShape
    ''' <summary>
    ''' This field uses MelneZaState, not DRAVOLIOVisualInteractionState.
    ''' </summary>
    Friend State As MelneZaState
End Structure
End Namespace
