' Decides, for one file-picker session, which entries may be highlighted, which may be returned as
' results, and which ones a double-click opens instead of choosing. CreateForOptions builds the
' policy from the picker mode. GetKind folds each FileSystemEntryType into a
' FileSystemSelectionKinds bucket. CanSelect, CanReturn and CanNavigateInto test an entry's bucket
' against the flag properties. The flags are plain settable properties, so a caller may still
' adjust them after CreateForOptions returns.
Imports JalriRex.FileSystem

Namespace JalriRex.FileSystem
Friend NotInheritable Class FilePickerSelectionPolicy

    ' Selection rule for the current file-picker session.
    ' Mode provides the initial policy, options may refine targets.
    Friend Property SelectableKinds As FileSystemSelectionKinds = FileSystemSelectionKinds.None

    ''' <summary>
    ''' Kinds that CanReturn accepts as a result. It is kept separate from SelectableKinds so a mode
    ''' can let an entry be picked without being returned, as SaveFile does.
    ''' </summary>
    Friend Property ResultKinds As FileSystemSelectionKinds = FileSystemSelectionKinds.None

    Friend Property AllowMultiSelect As Boolean = False

    Friend Property AcceptCurrentPathWhenNoSelection As Boolean = False

    ' Policy-level interaction flags.
    Friend Property InvokeNavigatesIntoFolders As Boolean = True

    Friend Property InvokeNavigatesIntoDrives As Boolean = True

    Friend Property InvokeNavigatesIntoSpecial As Boolean = True

    ''' <summary>
    ''' Nothing is rejected first. Otherwise the entry is selectable when its mapped kind shares a
    ''' bit with SelectableKinds: a Desktop entry maps to Folder and passes when SelectableKinds is
    ''' Folder Or Drive.
    ''' </summary>
    Friend Function CanSelect(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then Return False
        Return (SelectableKinds And GetKind(entry)) <> 0
    End Function

    Friend Function CanReturn(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then Return False
        Return (ResultKinds And GetKind(entry)) <> 0
    End Function

    ''' <summary>
    ''' Only the Folder, Drive and Special kinds can be entered, each gated by its own flag. Files
    ''' and entry types that map to None fall through to False.
    ''' </summary>
    Friend Function CanNavigateInto(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then Return False

        Select Case GetKind(entry)
            Case FileSystemSelectionKinds.Folder
                Return InvokeNavigatesIntoFolders
            Case FileSystemSelectionKinds.Drive
                Return InvokeNavigatesIntoDrives
            Case FileSystemSelectionKinds.Special
                Return InvokeNavigatesIntoSpecial
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Starts from the options' multi-select and current-path flags with every kind of navigation
    ''' enabled. The mode then sets the kinds and may override those flags.
    ''' </summary>
    Friend Shared Function CreateForOptions(options As FilePickerOptions) As FilePickerSelectionPolicy
        Dim resolved As FilePickerOptions = FilePickerOptions.SafeClone(options)
        Dim policy As New FilePickerSelectionPolicy With {
            .AllowMultiSelect = resolved.AllowMultiSelect,
            .AcceptCurrentPathWhenNoSelection = resolved.AcceptCurrentPathWhenNoSelection,
            .InvokeNavigatesIntoFolders = True,
            .InvokeNavigatesIntoDrives = True,
            .InvokeNavigatesIntoSpecial = True
        }

        Select Case resolved.Mode
            Case FilePickerMode.OpenFile
                policy.SelectableKinds = FileSystemSelectionKinds.FileItem
                policy.ResultKinds = FileSystemSelectionKinds.FileItem
            ' Files can be highlighted, but ResultKinds stays None, so no entry's kind matches it.
            ' Multi-select and the current-path fallback are forced off whatever the options say.
            Case FilePickerMode.SaveFile
                policy.SelectableKinds = FileSystemSelectionKinds.FileItem
                policy.ResultKinds = FileSystemSelectionKinds.None
                policy.AllowMultiSelect = False
                policy.AcceptCurrentPathWhenNoSelection = False
            Case FilePickerMode.PickTargets
                Dim targetKinds As FileSystemSelectionKinds = resolved.TargetKinds
                ' Nothing here is the enum's zero value, so options with no target kinds fall back
                ' to folders plus drives.
                If targetKinds = Nothing Then
                    targetKinds = FileSystemSelectionKinds.Folder Or FileSystemSelectionKinds.Drive
                End If

                policy.SelectableKinds = targetKinds
                policy.ResultKinds = targetKinds

                ' Only an exact Drive-only set turns off entering on invoke. A set of Drive Or
                ' Folder still navigates into folders, drives and special entries.
                If targetKinds = FileSystemSelectionKinds.Drive Then
                    ' Drive-target mode treats drives as selectable terminal targets,
                    ' so double-click should return them instead of entering them.
                    policy.InvokeNavigatesIntoFolders = False
                    policy.InvokeNavigatesIntoDrives = False
                    policy.InvokeNavigatesIntoSpecial = False
                Else
                    policy.InvokeNavigatesIntoFolders = True
                    policy.InvokeNavigatesIntoDrives = True
                    policy.InvokeNavigatesIntoSpecial = True
                End If
            ' Modes not listed above get None for both selectable and result kinds.
            Case Else
                policy.SelectableKinds = FileSystemSelectionKinds.None
                policy.ResultKinds = FileSystemSelectionKinds.None
        End Select

        Return policy
    End Function

    ''' <summary>
    ''' UserProfile, Desktop, Documents and Downloads count as folders, while Computer, RecycleBin,
    ''' ControlPanel and Network count as special. Any other type, and Nothing, maps to None.
    ''' </summary>
    Friend Shared Function GetKind(entry As FileSystemEntry) As FileSystemSelectionKinds
        If entry Is Nothing Then Return FileSystemSelectionKinds.None

        Select Case entry.EntryType
            Case FileSystemEntryType.FileItem
                Return FileSystemSelectionKinds.FileItem
            Case FileSystemEntryType.Folder,
                 FileSystemEntryType.UserProfile,
                 FileSystemEntryType.Desktop,
                 FileSystemEntryType.Documents,
                 FileSystemEntryType.Downloads
                Return FileSystemSelectionKinds.Folder
            Case FileSystemEntryType.Drive
                Return FileSystemSelectionKinds.Drive
            Case FileSystemEntryType.Special,
                 FileSystemEntryType.Computer,
                 FileSystemEntryType.RecycleBin,
                 FileSystemEntryType.ControlPanel,
                 FileSystemEntryType.Network
                Return FileSystemSelectionKinds.Special
        End Select

        Return FileSystemSelectionKinds.None
    End Function

End Class
End Namespace
