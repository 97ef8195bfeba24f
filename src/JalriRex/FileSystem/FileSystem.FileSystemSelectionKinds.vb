' Combinable flags for selectable entry kinds; All ORs the four kinds together, giving the value
' 15.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FileSystem
<Flags>
Public Enum FileSystemSelectionKinds
    None = 0
    FileItem = 1
    Folder = 2
    Drive = 4
    Special = 8

    All = FileItem Or Folder Or Drive Or Special
End Enum
End Namespace
