' Text editing shortcut actions for clipboard, undo and redo, selection, caret moves and
' deletions; None is the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.TextInput
Friend Enum DRAVOLIOTextShortcutAction
    None
    Copy
    Cut
    Paste
    Undo
    Redo
    SelectAll
    MovePreviousWord
    MoveNextWord
    MoveVisualLeft
    MoveVisualRight
    Home
    EndKey
    Backspace
    DeleteForward
End Enum
End Namespace
