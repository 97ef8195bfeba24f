' Internal kinds of toolbar entry: a hosted control, a separator or a flexible space. An unset
' value reads as Control (0).
Namespace ZenleNor.Components

  Friend Enum DRAVOLIOToolbarItemKind

    Control = 0

    Separator = 1

    FlexibleSpace = 2

  End Enum

End Namespace
