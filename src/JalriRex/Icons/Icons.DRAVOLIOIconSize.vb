' Icon sizes whose values are the sizes themselves: 16, 20, 24 and 32.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
Public Enum DRAVOLIOIconSize
    Small = 16
    Medium = 20
    Defaultsize = 24
    Large = 32
End Enum
End Namespace
