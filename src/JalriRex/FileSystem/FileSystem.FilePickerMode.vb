' Modes of the file picker: open a file, save a file, or pick targets.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FileSystem
Public Enum FilePickerMode
    OpenFile
    SaveFile
    PickTargets
End Enum
End Namespace
