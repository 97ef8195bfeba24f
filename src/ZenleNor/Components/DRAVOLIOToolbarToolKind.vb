' Internal identifiers for toolbar tools. None is 0, and the other tools sit in bands that start
' at 10, 30, 50, 70 and 90. Because of the gaps between bands, a range check or an array indexed
' by value would cover unused numbers.
Namespace ZenleNor.Components

  Friend Enum DRAVOLIOToolbarToolKind
    None = 0

    Back = 10
    Forward = 11
    Up = 12
    Home = 13
    Refresh = 14
    StopAction = 15

    Search = 30
    Filter = 31
    Sort = 32
    More = 33
    Settings = 34

    NewFolder = 50
    OpenFolder = 51
    Save = 52
    SaveAs = 53
    Upload = 54
    Export = 55

    Edit = 70
    Rename = 71
    Delete = 72
    Copy = 73
    Cut = 74
    Paste = 75
    Check = 76
    Clear = 77

    GridView = 90
    ListView = 91
    DetailsView = 92
  End Enum

End Namespace
