' Describes one item listed by the file system code: its name, full path and entry type, plus a
' size, UTC timestamps and hidden or read-only flags that callers fill in when they know them.
' IsFile and IsFolderLike classify the entry from EntryType alone.
Namespace ZenleNor.FileSystem

    Friend NotInheritable Class FileSystemEntry

        Friend Property Name As String = String.Empty
        Friend Property FullPath As String = String.Empty
        Friend Property EntryType As FileSystemEntryType = FileSystemEntryType.FileItem
        Friend Property Extension As String = String.Empty

        ''' <summary>
        ''' Unset values keep these defaults. LocalFileSystemProvider gives folders no size and sets
        ''' none of these values for drives.
        ''' </summary>
        Friend Property SizeBytes As Long = 0L
        Friend Property CreatedUtc As DateTime = Date.MinValue
        Friend Property ModifiedUtc As DateTime = Date.MinValue

        Friend Property IsHidden As Boolean = False
        Friend Property IsReadOnly As Boolean = False

        Friend ReadOnly Property IsFile As Boolean
            Get
                Return EntryType = FileSystemEntryType.FileItem
            End Get
        End Property

        ''' <summary>
        ''' Drives, ThisPC, RecycleBin and the named user folders count as folder-like, along with
        ''' Folder. FileItem and any type not listed return False.
        ''' </summary>
        Friend ReadOnly Property IsFolderLike As Boolean
            Get
                Select Case EntryType
                    Case FileSystemEntryType.Folder, FileSystemEntryType.Drive, FileSystemEntryType.RecycleBin,
                         FileSystemEntryType.ThisPC, FileSystemEntryType.Desktop, FileSystemEntryType.UserProfile,
                         FileSystemEntryType.OneDrive, FileSystemEntryType.Downloads, FileSystemEntryType.Documents,
                         FileSystemEntryType.Pictures, FileSystemEntryType.VideosMedia, FileSystemEntryType.MusicMedia
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Returns only Name, so formatting an entry as text shows just its name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

End Namespace
