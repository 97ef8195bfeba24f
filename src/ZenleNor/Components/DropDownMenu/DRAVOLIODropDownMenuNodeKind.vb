' Public node kinds in a drop-down menu structure, numbered implicitly from Root at 0.
Namespace ZenleNor.Components.DropDownMenu

  Public Enum DRAVOLIODropDownMenuNodeKind
    Root
    ActionItem
    SubMenu
    Separator
  End Enum

End Namespace
