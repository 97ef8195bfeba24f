' Seven-value scale stored per layer by RadiusProfile; Ss is 0, the default.
Option Explicit On
Option Strict On
Option Infer Off

Namespace JalriRex.Values
    Friend Enum RadiusScale
        Ss
        Sm
        Sl
        Mm
        Ml
        Ll
        Lx
    End Enum
End Namespace
