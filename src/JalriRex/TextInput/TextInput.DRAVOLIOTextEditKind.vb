' Kinds of text edit, Typing being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.TextInput
Friend Enum DRAVOLIOTextEditKind
    Typing
    Paste
    Cut
    Delete
    Backspace
    Programmatic
    SelectionOnly
End Enum
End Namespace
