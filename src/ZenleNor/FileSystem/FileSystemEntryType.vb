Namespace ZenleNor.FileSystem

  ''' <summary>
  ''' The named locations start at 10, so 4 to 9 are unused.
  ''' </summary>
  Friend Enum FileSystemEntryType

    FileItem = 0

    Folder = 1

    Drive = 2

    Special = 3

    Computer = 10

    RecycleBin = 11

    ControlPanel = 12

    Network = 13

    UserProfile = 14

    Desktop = 15

    Documents = 16

    Downloads = 17

  End Enum

End Namespace
