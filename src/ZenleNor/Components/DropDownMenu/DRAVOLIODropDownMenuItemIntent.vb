' Public intent of a drop-down menu item: Default (0) or Danger (1).
Namespace ZenleNor.Components.DropDownMenu

  Public Enum DRAVOLIODropDownMenuItemIntent
    [Default] = 0
    Danger = 1
  End Enum

End Namespace
