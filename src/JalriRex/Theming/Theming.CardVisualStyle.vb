' Card visual styles, Default or Secondary; Default is zero.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Enum CardVisualStyle
    [Default]
    Secondary
End Enum
End Namespace
