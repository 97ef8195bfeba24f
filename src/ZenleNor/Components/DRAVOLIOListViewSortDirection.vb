Option Strict On

Namespace ZenleNor.Components

''' <summary>
''' These use the same numbers as DRAVOLIODataGridSortDirection: None 0, Ascending 1, Descending 2.
''' </summary>
Public Enum DRAVOLIOListViewSortDirection
    None = 0
    Ascending = 1
    Descending = 2
End Enum

End Namespace
