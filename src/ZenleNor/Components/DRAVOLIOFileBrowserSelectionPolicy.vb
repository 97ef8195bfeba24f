' Decides whether a file-system entry may be picked, using five flags, and offers three preset
' factories. CanSelect tests IsFile first, so a file never reaches the EntryType switch. Other
' entries map Folder, Drive and Special to their own flags. AllowMultiSelect is stored here but
' CanSelect never reads it, so any single or multiple limit is applied by whatever uses the
' policy.
Imports ZenleNor.FileSystem

Namespace ZenleNor.Components

    '''======================================================================
    ''' SELECTION POLICY
    '''======================================================================
    Friend NotInheritable Class DRAVOLIOFileBrowserSelectionPolicy
        ''' <summary>
        ''' These defaults equal FilesOnly() with no argument: files only and a single pick.
        ''' </summary>
        Friend Property AllowMultiSelect As Boolean = False
        Friend Property AllowFileSelection As Boolean = True
        Friend Property AllowFolderSelection As Boolean = False
        Friend Property AllowDriveSelection As Boolean = False
        Friend Property AllowSpecialSelection As Boolean = False

        Friend Function CanSelect(entry As FileSystemEntry) As Boolean
            ' A null entry cannot be selected, so callers need not check it first.
            If entry Is Nothing Then Return False
            ' Files short-circuit here, so AllowFolderSelection and the others never affect a
            ' file, whatever its EntryType.
            If entry.IsFile Then Return AllowFileSelection

            Select Case entry.EntryType
                Case FileSystemEntryType.Folder : Return AllowFolderSelection
                Case FileSystemEntryType.Drive : Return AllowDriveSelection
                Case FileSystemEntryType.Special : Return AllowSpecialSelection
            End Select

            ' Any entry type without a Case, including a new enum member, is refused until a
            ' branch is added.
            Return False
        End Function

        ' Shared defaults
        Friend Shared Function FilesOnly(Optional allowMultiSelect As Boolean = False) As DRAVOLIOFileBrowserSelectionPolicy
            Return New DRAVOLIOFileBrowserSelectionPolicy With {
                .AllowMultiSelect = allowMultiSelect,
                .AllowFileSelection = True,
                .AllowFolderSelection = False,
                .AllowDriveSelection = False,
                .AllowSpecialSelection = False
            }
        End Function

        ''' <summary>
        ''' Drives count as folders here, so FoldersOnly(True) lets the user pick several folders or
        ''' drive roots but no files.
        ''' </summary>
        Friend Shared Function FoldersOnly(Optional allowMultiSelect As Boolean = False) As DRAVOLIOFileBrowserSelectionPolicy
            Return New DRAVOLIOFileBrowserSelectionPolicy With {
                .AllowMultiSelect = allowMultiSelect,
                .AllowFileSelection = False,
                .AllowFolderSelection = True,
                .AllowDriveSelection = True,
                .AllowSpecialSelection = False
            }
        End Function

        Friend Shared Function FilesAndFolders(Optional allowMultiSelect As Boolean = False) As DRAVOLIOFileBrowserSelectionPolicy
            Return New DRAVOLIOFileBrowserSelectionPolicy With {
                .AllowMultiSelect = allowMultiSelect,
                .AllowFileSelection = True,
                .AllowFolderSelection = True,
                .AllowDriveSelection = True,
                .AllowSpecialSelection = False
            }
        End Function

    End Class

End Namespace
