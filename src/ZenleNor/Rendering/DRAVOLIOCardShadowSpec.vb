' Two shadow layers, A and B, each with a DIP blur sigma, a byte alpha and a DIP Y offset, plus
' padding given as a pixel minimum and a sigma multiplier.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
Friend Structure DRAVOLIOCardShadowSpec
    Friend SigmaA_Dip As Single
    Friend AlphaA As Byte
    Friend OffY_A_Dip As Single
    Friend SigmaB_Dip As Single
    Friend AlphaB As Byte
    Friend OffY_B_Dip As Single
    Friend PadMinPx As Integer
    Friend PadSigmaMul As Single
End Structure
End Namespace
