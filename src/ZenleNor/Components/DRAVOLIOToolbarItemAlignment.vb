' Public choice of the edge a toolbar item aligns to. Left is 0, so an unset value means Left.
Namespace ZenleNor.Components

  Public Enum DRAVOLIOToolbarItemAlignment
    Left = 0
    Right = 1
  End Enum

End Namespace
