' Internal entry types in which several names share one value: File equals FileItem, SystemFolder
' and CustomFolder equal Folder, and ThisPC equals Computer. Values jump from Special at 3 to
' Computer at 10.
Namespace ZenleNor.FileSystem

  Friend Enum FileSystemEntryType

    FileItem = 0

    File = FileItem

    Folder = 1

    SystemFolder = Folder

    CustomFolder = Folder

    Drive = 2

    Special = 3

    Computer = 10

    ThisPC = Computer

    RecycleBin = 11

    ControlPanel = 12

    Network = 13

    UserProfile = 14

    Desktop = 15

    Documents = 16

    Downloads = 17

    OneDrive = 18

    Pictures = 19

    VideosMedia = 20

    MusicMedia = 21

  End Enum

End Namespace
