' Steps of a text composition, None being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.TextInput
Friend Enum DRAVOLIOTextCompositionAction
    None
    Begin
    Update
    Commit
    Cancel
End Enum
End Namespace
