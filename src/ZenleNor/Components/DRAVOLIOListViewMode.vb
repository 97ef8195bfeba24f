' Public list view modes, from Details 0 to Tiles 3.
Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIOListViewMode
    Details = 0
    List = 1
    LargeIcon = 2
    Tiles = 3
End Enum

End Namespace
