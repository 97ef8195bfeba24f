' Contract for a file system source: list the roots and a path's children as FileSystemEntry
' lists, test whether directories or files exist, and get parent, combine and normalize path
' strings.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic

Namespace JalriRex.FileSystem
Friend Interface IFileSystemProvider
    Function GetRoots() As List(Of FileSystemEntry)
    Function GetChildren(ByVal path As String) As List(Of FileSystemEntry)

    Function DirectoryExists(ByVal path As String) As Boolean
    Function FileExists(ByVal path As String) As Boolean

    Function GetParentPath(ByVal path As String) As String
    Function CombinePath(ByVal basePath As String, ByVal childName As String) As String

    Function NormalizePath(ByVal path As String) As String
End Interface
End Namespace
