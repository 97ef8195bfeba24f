' Internal kinds of view-model binding, numbered implicitly from Text at 0.
Namespace ZenleNor.DataBinding

  Friend Enum DRAVOLIOViewModelBindingKind
    Text
    Enabled
    Selection
    List
    Command
  End Enum

End Namespace
