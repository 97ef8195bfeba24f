' Public list view chrome modes: Standalone 0, Embedded 1, Transparent 2.
Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIOListViewChromeMode
    Standalone = 0
    Embedded = 1
    Transparent = 2
End Enum

End Namespace
