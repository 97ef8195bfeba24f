' Public file-picker modes with explicit values. OpenFile is 0 and is the default.
Namespace ZenleNor.FileSystem

  Public Enum DRAVOLIOFilePickerMode
    OpenFile = 0
    SaveFile = 1
    PickTargets = 2
  End Enum

End Namespace
