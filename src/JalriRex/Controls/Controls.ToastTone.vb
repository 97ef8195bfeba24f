' Tones a toast can take, Neutral being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Public Enum ToastTone
    Neutral
    Success
    Info
    Warning
    Danger
End Enum
End Namespace
