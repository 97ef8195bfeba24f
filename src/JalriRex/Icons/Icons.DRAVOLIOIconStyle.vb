' Icon drawing styles, Outline being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
Public Enum DRAVOLIOIconStyle
    Outline
    Colored
End Enum
End Namespace
