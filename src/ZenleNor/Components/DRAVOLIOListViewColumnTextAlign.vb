' Column text alignment: Left 0, Center 1, Right 2.
Option Strict On

Namespace ZenleNor.Components

Public Enum DRAVOLIOListViewColumnTextAlign
    Left = 0
    Center = 1
    Right = 2
End Enum

End Namespace
