' Internal binding directions. OneWayToTarget is 0 and is therefore the default.
Namespace ZenleNor.DataBinding

  Friend Enum DRAVOLIOViewModelBindingMode
    OneWayToTarget
    TwoWay
    OneTime
  End Enum

End Namespace
