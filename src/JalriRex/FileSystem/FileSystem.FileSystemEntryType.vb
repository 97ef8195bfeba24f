Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FileSystem
''' <summary>
''' From Computer on, the values equal DRAVOLIOIconObjectKind; below 10 they are one lower than it.
''' </summary>
Friend Enum FileSystemEntryType
    FileItem
    Folder
    Drive
    Special
    Computer = 10
    RecycleBin = 11
    ControlPanel = 12
    Network = 13
    UserProfile = 14
    Desktop = 15
    Documents = 16
    Downloads = 17
End Enum
End Namespace
