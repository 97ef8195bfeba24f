' Internal kinds of effect a tree keyboard event had, numbered implicitly from None at 0.
Namespace ZenleNor.Components

  Friend Enum DRAVOLIOTreeKeyboardAction
    None
    SelectionChanged
    ExpansionChanged
    Activated
  End Enum

End Namespace
