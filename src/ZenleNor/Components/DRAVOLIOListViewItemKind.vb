' List item kind: Normal 0 or GroupHeader 1.
Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIOListViewItemKind
    Normal = 0
    GroupHeader = 1
End Enum

End Namespace
