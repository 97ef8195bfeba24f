' Bit flags for selectable entry kinds. All is 15, the OR of FileItem, Folder, Drive and Special.
Namespace ZenleNor.FileSystem

  <Flags>
  Public Enum DRAVOLIOFileSystemSelectionKinds
    None = 0
    FileItem = 1
    Folder = 2
    Drive = 4
    Special = 8
    All = 15
  End Enum

End Namespace
