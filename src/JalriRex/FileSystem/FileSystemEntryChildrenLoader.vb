' Lists the children of one folder-like entry through an IFileSystemProvider, dropping Nothing
' items and, unless asked otherwise, hidden ones.
Namespace JalriRex.FileSystem
Friend NotInheritable Class FileSystemEntryChildrenLoader

    Private ReadOnly _provider As IFileSystemProvider

    Public Sub New()
        Me.New(New LocalFileSystemProvider())
    End Sub

    Public Sub New(provider As IFileSystemProvider)
        _provider = If(provider, New LocalFileSystemProvider())
    End Sub

    ''' <summary>
    ''' Every failure path returns an empty list rather than Nothing. That covers a Nothing entry, a
    ''' non-folder-like entry, a blank FullPath such as the virtual This PC entries, a provider
    ''' exception and a Nothing provider result. The provider's order is kept.
    ''' </summary>
    Public Function GetChildren(entry As FileSystemEntry,
                                Optional showHidden As Boolean = False) As List(Of FileSystemEntry)

        Dim result As New List(Of FileSystemEntry)()
        If entry Is Nothing Then Return result

        If Not entry.IsFolderLike Then Return result
        If String.IsNullOrWhiteSpace(entry.FullPath) Then Return result

        Dim rawChildren As List(Of FileSystemEntry)
        Try
            rawChildren = _provider.GetChildren(entry.FullPath)
        Catch
            Return result
        End Try

        If rawChildren Is Nothing Then Return result

        For Each child As FileSystemEntry In rawChildren
            If child Is Nothing Then Continue For
            If showHidden = False AndAlso child.IsHidden Then Continue For
            result.Add(child)
        Next

        Return result

    End Function

End Class
End Namespace
