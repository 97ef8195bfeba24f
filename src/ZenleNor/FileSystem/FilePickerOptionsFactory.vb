' Builds the preset option sets behind the shared methods of DRAVOLIOFilePickerOptions. Each
' method fills a new instance with a fixed Mode, the caller's text and flags, and whatever
' settings that preset fixes. It then passes the instance through the private Normalize, which
' calls the instance's own Normalize. As a result, each returned instance has no Nothing strings,
' a cleaned filter and a non-zero TargetKinds, whatever the caller passed. The class holds no
' state and cannot be instantiated.
Namespace ZenleNor.FileSystem

    Friend NotInheritable Class FilePickerOptionsFactory

        ''' <summary>
        ''' Private constructor, so callers use only the shared methods.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function OpenFile(
        Optional title As String = "Open File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional footerText As String = "",
        Optional primaryButtonText As String = "") As DRAVOLIOFilePickerOptions

            ' An OpenFile picker never accepts the current path. After Normalize, a Nothing title
            ' comes back empty and a Nothing or blank filter comes back as '*.*'.
            Return Normalize(New DRAVOLIOFilePickerOptions With {
                .Mode = DRAVOLIOFilePickerMode.OpenFile,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = filter,
                .ShowHidden = showHidden,
                .AllowMultiSelect = allowMultiSelect,
                .FooterText = footerText,
                .PrimaryButtonTextOverride = primaryButtonText,
                .AcceptCurrentPathWhenNoSelection = False
            })
        End Function

        Friend Shared Function SaveFile(
        Optional title As String = "Save File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional fileName As String = "",
        Optional confirmOverwrite As Boolean = True,
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            ' FileName and ConfirmOverwrite pass through unchanged, except that a Nothing FileName
            ' becomes empty. Multi-select is always off when saving.
            Return Normalize(New DRAVOLIOFilePickerOptions With {
                .Mode = DRAVOLIOFilePickerMode.SaveFile,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = filter,
                .FileName = fileName,
                .ConfirmOverwrite = confirmOverwrite,
                .ShowHidden = showHidden,
                .AllowMultiSelect = False,
                .PrimaryButtonTextOverride = primaryButtonText,
                .FooterText = footerText,
                .AcceptCurrentPathWhenNoSelection = False
            })
        End Function

        Friend Shared Function FolderPicker(
        Optional title As String = "Select Folder",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            ' Target presets take no filter argument, so Filter is fixed at '*.*'. TargetKinds is
            ' Folder alone, and only one item can be selected.
            Return Normalize(New DRAVOLIOFilePickerOptions With {
                .Mode = DRAVOLIOFilePickerMode.PickTargets,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = "*.*",
                .ShowHidden = showHidden,
                .PrimaryButtonTextOverride = primaryButtonText,
                .FooterText = footerText,
                .TargetKinds = DRAVOLIOFileSystemSelectionKinds.Folder,
                .AllowMultiSelect = False,
                .AcceptCurrentPathWhenNoSelection = acceptCurrentPathWhenNoSelection
            })
        End Function

        Friend Shared Function MultiFolderPicker(
        Optional title As String = "Select Folders",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            ' Same as FolderPicker, except that AllowMultiSelect is always True.
            Return Normalize(New DRAVOLIOFilePickerOptions With {
                .Mode = DRAVOLIOFilePickerMode.PickTargets,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = "*.*",
                .ShowHidden = showHidden,
                .PrimaryButtonTextOverride = primaryButtonText,
                .FooterText = footerText,
                .TargetKinds = DRAVOLIOFileSystemSelectionKinds.Folder,
                .AllowMultiSelect = True,
                .AcceptCurrentPathWhenNoSelection = acceptCurrentPathWhenNoSelection
            })
        End Function

        Friend Shared Function DrivePicker(
        Optional title As String = "Select Drive",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            ' Drive-only picker. It never accepts the current path when nothing is selected,
            ' whereas in the folder presets the caller decides.
            Return Normalize(New DRAVOLIOFilePickerOptions With {
                .Mode = DRAVOLIOFilePickerMode.PickTargets,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = "*.*",
                .ShowHidden = showHidden,
                .PrimaryButtonTextOverride = primaryButtonText,
                .FooterText = footerText,
                .TargetKinds = DRAVOLIOFileSystemSelectionKinds.Drive,
                .AllowMultiSelect = allowMultiSelect,
                .AcceptCurrentPathWhenNoSelection = False
            })
        End Function

        Friend Shared Function FolderAndDrivePicker(
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = True,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            ' Combines both target flags. Unlike the other target presets, its parameter list
            ' defaults multi-select to True.
            Return Normalize(New DRAVOLIOFilePickerOptions With {
                .Mode = DRAVOLIOFilePickerMode.PickTargets,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = "*.*",
                .ShowHidden = showHidden,
                .PrimaryButtonTextOverride = primaryButtonText,
                .FooterText = footerText,
                .TargetKinds = DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive,
                .AllowMultiSelect = allowMultiSelect,
                .AcceptCurrentPathWhenNoSelection = acceptCurrentPathWhenNoSelection
            })
        End Function

        ''' <summary>
        ''' General form of the presets above, in which the caller chooses the target kinds
        ''' directly.
        ''' </summary>
        Friend Shared Function TargetsPicker(
        targetKinds As DRAVOLIOFileSystemSelectionKinds,
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            ' A zero flag set is resolved before the instance is built. For example, targetKinds 0
            ' becomes Folder Or Drive, while Drive passes through as it is.
            Dim ResolvedTargetKinds As DRAVOLIOFileSystemSelectionKinds = targetKinds

            If ResolvedTargetKinds = 0 Then
                ResolvedTargetKinds = DRAVOLIOFileSystemSelectionKinds.Folder Or
                                      DRAVOLIOFileSystemSelectionKinds.Drive
            End If

            Return Normalize(New DRAVOLIOFilePickerOptions With {
                .Mode = DRAVOLIOFilePickerMode.PickTargets,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = "*.*",
                .ShowHidden = showHidden,
                .PrimaryButtonTextOverride = primaryButtonText,
                .FooterText = footerText,
                .TargetKinds = ResolvedTargetKinds,
                .AllowMultiSelect = allowMultiSelect,
                .AcceptCurrentPathWhenNoSelection = acceptCurrentPathWhenNoSelection
            })
        End Function

        ''' <summary>
        ''' Used by each preset above. It substitutes a default instance for Nothing, applies the
        ''' instance Normalize, and otherwise returns the same object it received.
        ''' </summary>
        Private Shared Function Normalize(
        options As DRAVOLIOFilePickerOptions) As DRAVOLIOFilePickerOptions

            Dim Result As DRAVOLIOFilePickerOptions = If(options,
                                                    New DRAVOLIOFilePickerOptions())

            Result.Normalize()
            Return Result
        End Function

    End Class

End Namespace
