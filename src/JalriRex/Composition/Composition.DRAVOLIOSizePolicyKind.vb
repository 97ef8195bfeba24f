' Kinds of size policy a layout item can use, Auto being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Composition
Public Enum DRAVOLIOSizePolicyKind
    Auto
    Fill
    Fixed
    Range
    Stretch
End Enum
End Namespace
