' Public sizing mode for a toolbar item. An unset value reads as Fixed (0).
Namespace ZenleNor.Components

  Public Enum DRAVOLIOToolbarItemSizing
    Fixed = 0
    Fill = 1
  End Enum

End Namespace
