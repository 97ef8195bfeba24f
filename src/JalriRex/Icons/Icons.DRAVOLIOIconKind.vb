' Icon identifiers with explicit values grouped in ranges: navigation from 10, view tools from 30,
' files from 50, edit actions from 70, preview tools from 90 and status from 110.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Icons
Public Enum DRAVOLIOIconKind
    None = 0

    ''' <summary>
    ''' Computer alone sits at 1, outside the groups that start on multiples of ten.
    ''' </summary>
    Computer = 1
    Back = 10
    Forward = 11
    Up = 12
    Home = 13
    Refresh = 14
    Stopaction = 15

    Search = 30
    Filter = 31
    Sort = 32
    More = 33
    Settings = 34
    GridView = 35
    ListView = 36
    DetailsView = 37

    Folder = 50
    File = 51
    Drive = 52
    NewFolder = 53
    OpenFolder = 54
    Save = 55
    SaveAs = 56
    Upload = 57
    Export = 58

    Plus = 70
    Minus = 71
    Edit = 72
    Rename = 73
    Delete = 74
    Copy = 75
    Cut = 76
    Paste = 77
    Check = 78
    Clear = 79

    RotateLeft = 90
    RotateRight = 91
    ZoomIn = 92
    ZoomOut = 93
    ResetView = 94
    Expand = 95

    Info = 110
    Success = 111
    Warning = 112
    Failure = 113
    Question = 114
    Security = 115
End Enum
End Namespace
