' Icon object kinds: 0 to 4 for the basic entries, then 10 to 17 for the named locations.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
Public Enum DRAVOLIOIconObjectKind
    Unknown = 0
    File = 1
    Folder = 2
    Drive = 3
    Special = 4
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
