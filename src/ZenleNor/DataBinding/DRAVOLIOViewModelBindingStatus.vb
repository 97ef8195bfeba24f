' Internal binding outcomes numbered 0 to 7. Ready is the default and Failed is the last value.
Namespace ZenleNor.DataBinding

  Friend Enum DRAVOLIOViewModelBindingStatus
    Ready
    MissingSource
    MissingSourcePath
    MissingTarget
    MissingTargetWriter
    MissingTargetReader
    MissingCommandRegistry
    Failed
  End Enum

End Namespace
