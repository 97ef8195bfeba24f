' Public data grid selection mode and sort direction enums, with None at 0 in both.
Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIODataGridSelectionMode
    None = 0
    Row
    Cell
End Enum

Public Enum DRAVOLIODataGridSortDirection
    None = 0
    Ascending
    Descending
End Enum

End Namespace
