' Result kinds of the text input pipeline, None being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.TextInput
Friend Enum DRAVOLIOTextInputPipelineResultKind
    None
    Consumed
    CaretChanged
    TextChanged
    VisualChanged
End Enum
End Namespace
