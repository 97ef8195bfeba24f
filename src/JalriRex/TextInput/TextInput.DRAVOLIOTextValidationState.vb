' Validation states for text input, None being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.TextInput
Public Enum DRAVOLIOTextValidationState
    None
    Information
    Success
    Warning
    [Error]
End Enum
End Namespace
