Option Strict On
Option Explicit On
Option Infer Off

Namespace JalriRex.FileSystem

    ''' <summary>
    ''' File system entry returned by providers.
    ''' Represents file and logical folder-like targets.
    ''' </summary>
    Friend NotInheritable Class FileSystemEntry

        ''' <summary>
        ''' Gets or sets display name.
        ''' </summary>
        Friend Property Name As String = String.Empty

        ''' <summary>
        ''' Gets or sets full path or logical provider path.
        ''' </summary>
        Friend Property FullPath As String = String.Empty

        ''' <summary>
        ''' Gets or sets entry type.
        ''' </summary>
        Friend Property EntryType As FileSystemEntryType = FileSystemEntryType.FileItem

        ''' <summary>
        ''' Gets or sets extension.
        ''' Empty string means no extension or not applicable.
        ''' </summary>
        Friend Property Extension As String = String.Empty

        ''' <summary>
        ''' Gets or sets byte size for file entries.
        ''' </summary>
        Friend Property SizeBytes As Long = 0

        ''' <summary>
        ''' Gets or sets creation time in UTC.
        ''' </summary>
        Friend Property CreatedUtc As Date = Date.MinValue

        ''' <summary>
        ''' Gets or sets last modified time in UTC.
        ''' </summary>
        Friend Property ModifiedUtc As Date = Date.MinValue

        ''' <summary>
        ''' Gets or sets hidden flag.
        ''' </summary>
        Friend Property IsHidden As Boolean = False

        ''' <summary>
        ''' Gets or sets read-only flag.
        ''' </summary>
        Friend Property IsReadOnly As Boolean = False

        ''' <summary>
        ''' Gets whether the entry is a file.
        ''' </summary>
        Friend ReadOnly Property IsFile As Boolean
            Get
                ' An entry is a file only when EntryType is FileItem. FileItem is not in the
                ' folder-like list below, so IsFile and IsFolderLike are never both true.
                Return EntryType = FileSystemEntryType.FileItem
            End Get
        End Property

        ''' <summary>
        ''' Gets whether the entry behaves like a folder target.
        ''' Drive, Folder, UserProfile, Desktop, Documents and Downloads are folder-like.
        ''' </summary>
        Friend ReadOnly Property IsFolderLike As Boolean
            Get
                ' Any type not listed here is not folder-like. A new folder-style type must be
                ' added to this list to be reported as one.
                Select Case EntryType
                    Case FileSystemEntryType.Drive,
                         FileSystemEntryType.Folder,
                         FileSystemEntryType.UserProfile,
                         FileSystemEntryType.Desktop,
                         FileSystemEntryType.Documents,
                         FileSystemEntryType.Downloads
                        Return True

                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Returns printable text.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Name defaults to an empty string, so an unnamed entry prints as blank text rather
            ' than as a type name.
            Return Me.Name
        End Function

    End Class

End Namespace
