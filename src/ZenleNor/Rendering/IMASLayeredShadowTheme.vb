' Exposes one idle shadow layer: a blur sigma and an offset in DIPs, and a byte alpha.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
Friend Interface IMASLayeredShadowTheme
    ReadOnly Property SigmaDipIdle As Single
    ReadOnly Property OffsetDipIdle As Single
    ReadOnly Property AlphaIdle As Byte
End Interface
End Namespace
