' Lists the feedback levels for a text input's validation, from none through information, success
' and warning to error.
Namespace JalriRex.TextInput

Public Enum DRAVOLIOTextInputValidationState
    None = 0
    Information = 1
    Success = 2
    Warning = 3
    [Error] = 4
End Enum

End Namespace
