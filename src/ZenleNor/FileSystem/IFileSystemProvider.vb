' Internal contract for browsing a file system using string paths. It covers root and child
' listings, existence checks for directories and files, and path helpers that get a parent,
' combine a base with a child name, and normalize a path.
Namespace ZenleNor.FileSystem

  Friend Interface IFileSystemProvider

    Function GetRoots() As List(Of FileSystemEntry)

    Function GetChildren(ByVal path As String) As List(Of FileSystemEntry)

    Function DirectoryExists(ByVal path As String) As Boolean

    Function FileExists(ByVal path As String) As Boolean

    ''' <summary>
    ''' (none)
    ''' </summary>
    Function GetParentPath(ByVal path As String) As String

    Function CombinePath(ByVal basePath As String,
                         ByVal childName As String) As String

    Function NormalizePath(ByVal path As String) As String

  End Interface

End Namespace
