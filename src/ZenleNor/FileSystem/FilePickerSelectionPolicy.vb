' Decides how a picker treats each file system entry by mapping the entry's type to a
' selection-kind flag and testing it against flag masks. There are separate masks for what can be
' highlighted and what can be returned, plus per-kind switches for navigating into an entry when
' it is invoked. CreateForOptions fills these from the picker mode, and GetKind is the single
' mapping that CanSelect, CanReturn and CanNavigateInto all rely on.
Namespace ZenleNor.FileSystem
Friend NotInheritable Class FilePickerSelectionPolicy
    ''' <summary>
    ''' Both masks default to None, so a policy built directly rejects every entry until its masks
    ''' are set.
    ''' </summary>
    Friend Property SelectableKinds As DRAVOLIOFileSystemSelectionKinds = DRAVOLIOFileSystemSelectionKinds.None
    Friend Property ResultKinds As DRAVOLIOFileSystemSelectionKinds = DRAVOLIOFileSystemSelectionKinds.None
    Friend Property AllowMultiSelect As Boolean = False
    Friend Property AcceptCurrentPathWhenNoSelection As Boolean = False
    Friend Property InvokeNavigatesIntoFolders As Boolean = True
    Friend Property InvokeNavigatesIntoDrives As Boolean = True
    Friend Property InvokeNavigatesIntoSpecial As Boolean = True

    ''' <summary>
    ''' Tests the entry's kind with a bitwise And. With a mask of Folder Or Drive, a Drive entry
    ''' gives Drive (nonzero, so True) and a file gives None (False).
    ''' </summary>
    Friend Function CanSelect(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then
            Return False
        End If

        Return (SelectableKinds And FilePickerSelectionPolicy.GetKind(entry)) <> DRAVOLIOFileSystemSelectionKinds.None
    End Function

    ''' <summary>
    ''' Kept separate from CanSelect because a mode can allow highlighting entries that still cannot
    ''' be returned as the result, as SaveFile does.
    ''' </summary>
    Friend Function CanReturn(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then
            Return False
        End If

        Return (ResultKinds And FilePickerSelectionPolicy.GetKind(entry)) <> DRAVOLIOFileSystemSelectionKinds.None
    End Function

    ''' <summary>
    ''' Only the Folder, Drive and Special kinds can ever be entered. Files and unmapped entry types
    ''' fall through to False whatever the switches say.
    ''' </summary>
    Friend Function CanNavigateInto(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then
            Return False
        End If

        Dim kind As DRAVOLIOFileSystemSelectionKinds = FilePickerSelectionPolicy.GetKind(entry)
        Select Case kind
            Case DRAVOLIOFileSystemSelectionKinds.Folder
                Return InvokeNavigatesIntoFolders
            Case DRAVOLIOFileSystemSelectionKinds.Drive
                Return InvokeNavigatesIntoDrives
            Case DRAVOLIOFileSystemSelectionKinds.Special
                Return InvokeNavigatesIntoSpecial
        End Select

        Return False
    End Function

    Friend Shared Function CreateForOptions(options As DRAVOLIOFilePickerOptions) As FilePickerSelectionPolicy
        ' Options are read only through SafeClone, and every policy field below is derived from
        ' that value.
        Dim safeOptions As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.SafeClone(options)
        Dim policy As New FilePickerSelectionPolicy With {
            .AllowMultiSelect = safeOptions.AllowMultiSelect,
            .AcceptCurrentPathWhenNoSelection = safeOptions.AcceptCurrentPathWhenNoSelection,
            .InvokeNavigatesIntoFolders = True,
            .InvokeNavigatesIntoDrives = True,
            .InvokeNavigatesIntoSpecial = True
        }

        Select Case safeOptions.Mode
            Case DRAVOLIOFilePickerMode.OpenFile
                policy.SelectableKinds = DRAVOLIOFileSystemSelectionKinds.FileItem
                policy.ResultKinds = DRAVOLIOFileSystemSelectionKinds.FileItem

            ' In SaveFile mode files can be highlighted, but ResultKinds None makes CanReturn
            ' False for every entry. Multi-select and accepting the current path are forced off
            ' whatever the options say.
            Case DRAVOLIOFilePickerMode.SaveFile
                policy.SelectableKinds = DRAVOLIOFileSystemSelectionKinds.FileItem
                policy.ResultKinds = DRAVOLIOFileSystemSelectionKinds.None
                policy.AllowMultiSelect = False
                policy.AcceptCurrentPathWhenNoSelection = False

            Case DRAVOLIOFilePickerMode.PickTargets
                Dim targetKinds As DRAVOLIOFileSystemSelectionKinds = safeOptions.TargetKinds
                ' If no target kinds are given, the policy defaults to Folder Or Drive.
                If targetKinds = DRAVOLIOFileSystemSelectionKinds.None Then
                    targetKinds = DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive
                End If

                policy.SelectableKinds = targetKinds
                policy.ResultKinds = targetKinds

                ' The equality test matches only a mask of exactly Drive. Drive Or Folder takes
                ' the Else branch and keeps navigation on, while a pure drive picker cannot enter
                ' any entry.
                If targetKinds = DRAVOLIOFileSystemSelectionKinds.Drive Then
                    policy.InvokeNavigatesIntoFolders = False
                    policy.InvokeNavigatesIntoDrives = False
                    policy.InvokeNavigatesIntoSpecial = False
                Else
                    policy.InvokeNavigatesIntoFolders = True
                    policy.InvokeNavigatesIntoDrives = True
                    policy.InvokeNavigatesIntoSpecial = True
                End If

            ' For unknown modes nothing is selectable or returnable, but the three navigation
            ' switches keep the True values set above.
            Case Else
                policy.SelectableKinds = DRAVOLIOFileSystemSelectionKinds.None
                policy.ResultKinds = DRAVOLIOFileSystemSelectionKinds.None
        End Select

        Return policy
    End Function

    ''' <summary>
    ''' Collapses the many entry types into four kinds. Known folders such as Desktop and Downloads
    ''' count as Folder, shell locations such as Computer or RecycleBin count as Special, and any
    ''' other type gives None.
    ''' </summary>
    Friend Shared Function GetKind(entry As FileSystemEntry) As DRAVOLIOFileSystemSelectionKinds
        If entry Is Nothing Then
            Return DRAVOLIOFileSystemSelectionKinds.None
        End If

        Select Case entry.EntryType
            Case FileSystemEntryType.FileItem
                Return DRAVOLIOFileSystemSelectionKinds.FileItem

            Case FileSystemEntryType.Folder,
                 FileSystemEntryType.UserProfile,
                 FileSystemEntryType.Desktop,
                 FileSystemEntryType.Documents,
                 FileSystemEntryType.Downloads
                Return DRAVOLIOFileSystemSelectionKinds.Folder

            Case FileSystemEntryType.Drive
                Return DRAVOLIOFileSystemSelectionKinds.Drive

            Case FileSystemEntryType.Special,
                 FileSystemEntryType.Computer,
                 FileSystemEntryType.RecycleBin,
                 FileSystemEntryType.ControlPanel,
                 FileSystemEntryType.Network
                Return DRAVOLIOFileSystemSelectionKinds.Special
        End Select

        Return DRAVOLIOFileSystemSelectionKinds.None
    End Function
End Class
End Namespace
