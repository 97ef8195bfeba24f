' Loads the visible children of a folder-like entry through a file system provider. It uses the
' provider's cancellable interface when the provider implements it and falls back to the plain
' call otherwise. Entries that are not folder-like, blank paths and provider failures all yield an
' empty list, while cancellation is raised to the caller as an OperationCanceledException.
Imports System.Collections.Generic
Imports System.Threading

Imports ZenleNor.Diagnostics

Namespace ZenleNor.FileSystem
Friend NotInheritable Class FileSystemEntryChildrenLoader
    Private ReadOnly _provider As IFileSystemProvider

    Friend Sub New()
        Me.New(New LocalFileSystemProvider())
    End Sub

    Friend Sub New(provider As IFileSystemProvider)
        _provider = If(provider, New LocalFileSystemProvider())
    End Sub

    ''' <summary>
    ''' Passes CancellationToken.None, so this overload never cancels.
    ''' </summary>
    Friend Function GetChildren(entry As FileSystemEntry, Optional showHidden As Boolean = False) As List(Of FileSystemEntry)
        Return GetChildren(entry, showHidden, CancellationToken.None)
    End Function

    Friend Function GetChildren(entry As FileSystemEntry, showHidden As Boolean, cancellationToken As CancellationToken) As List(Of FileSystemEntry)
        Dim result As New List(Of FileSystemEntry)()
        If entry Is Nothing Then Return result
        If Not entry.IsFolderLike Then Return result
        ' Entries with an empty FullPath, such as the Network or Recycle Bin entries, produce no
        ' children.
        If String.IsNullOrWhiteSpace(entry.FullPath) Then Return result

        Dim children As List(Of FileSystemEntry)
        Try
            cancellationToken.ThrowIfCancellationRequested()
            Dim cancellableProvider As IFileSystemCancellableProvider = TryCast(_provider, IFileSystemCancellableProvider)
            If cancellableProvider IsNot Nothing Then
                children = cancellableProvider.GetChildren(entry.FullPath, cancellationToken)
            Else
                children = _provider.GetChildren(entry.FullPath)
            End If
            cancellationToken.ThrowIfCancellationRequested()
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "GetChildren", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\FileSystem\FileSystemEntryChildrenLoader.vb", 54)
            Return result
        End Try

        If children Is Nothing Then Return result

        For Each childEntry As FileSystemEntry In children
            ' Cancellation is checked again for each child, so a long list stops early. Null
            ' children are dropped, and hidden ones are dropped unless showHidden is True.
            cancellationToken.ThrowIfCancellationRequested()
            If childEntry Is Nothing Then Continue For
            If Not showHidden AndAlso childEntry.IsHidden Then Continue For
            result.Add(childEntry)
        Next

        Return result
    End Function
End Class
End Namespace
