' Seven radius scale codes numbered 0 to 6, with Ss as the default.
Namespace ZenleNor.Values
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
