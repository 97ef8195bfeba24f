' Internal provider contract that lists root entries and the children of a path. Each call accepts
' a CancellationToken from the caller.
Imports System.Threading

Namespace ZenleNor.FileSystem

  Friend Interface IFileSystemCancellableProvider

    Function GetRoots(ByVal cancellationToken As CancellationToken) As List(Of FileSystemEntry)

    Function GetChildren(ByVal path As String,
                         ByVal cancellationToken As CancellationToken) As List(Of FileSystemEntry)

  End Interface

End Namespace
