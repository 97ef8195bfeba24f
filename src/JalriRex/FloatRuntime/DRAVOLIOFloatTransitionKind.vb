' Combinable transition flags for floats: Fade, Scale and four slide directions, as powers of two
' from 1 to 32.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
<Flags>
Friend Enum DRAVOLIOFloatTransitionKind
    None = 0
    Fade = 1
    Scale = 2
    SlideFromLeft = 4
    SlideFromRight = 8
    SlideFromTop = 16
    SlideFromBottom = 32
End Enum
End Namespace
