Option Strict On
Option Explicit On
Option Infer Off

Namespace JalriRex.FileSystem

    ''' <summary>
    ''' Internal factory for file picker options.
    ''' </summary>
    Friend NotInheritable Class FilePickerOptionsFactory

        ''' <summary>
        ''' Private constructor. The class exposes only shared factory methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates open-file options.
        ''' </summary>
        Friend Shared Function OpenFile(
            Optional ByVal title As String = "Open File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal primaryButtonText As String = ""
        ) As FilePickerOptions
            ' Open mode never uses the current-path fallback. TargetKinds keeps its default
            ' because file modes ignore it.
            Return Normalize(
                New FilePickerOptions() With {
                    .Mode = FilePickerMode.OpenFile,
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

        ''' <summary>
        ''' Creates save-file options.
        ''' </summary>
        Friend Shared Function SaveFile(
            Optional ByVal title As String = "Save File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal fileName As String = "",
            Optional ByVal confirmOverwrite As Boolean = True,
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' FileName and ConfirmOverwrite are set only by this factory. Multi-select is forced
            ' off whatever the caller wants.
            Return Normalize(
                New FilePickerOptions() With {
                    .Mode = FilePickerMode.SaveFile,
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

        ''' <summary>
        ''' Creates folder picker options.
        ''' </summary>
        Friend Shared Function FolderPicker(
            Optional ByVal title As String = "Select Folder",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' All target-mode factories fix the filter to "*.*" and take no filter argument. This
            ' one allows one folder and no drives.
            Return Normalize(
                New FilePickerOptions() With {
                    .Mode = FilePickerMode.PickTargets,
                    .Title = title,
                    .InitialPath = initialPath,
                    .Filter = "*.*",
                    .ShowHidden = showHidden,
                    .PrimaryButtonTextOverride = primaryButtonText,
                    .FooterText = footerText,
                    .TargetKinds = FileSystemSelectionKinds.Folder,
                    .AllowMultiSelect = False,
                    .AcceptCurrentPathWhenNoSelection =
                        acceptCurrentPathWhenNoSelection
                })
        End Function

        ''' <summary>
        ''' Creates multi-folder picker options.
        ''' </summary>
        Friend Shared Function MultiFolderPicker(
            Optional ByVal title As String = "Select Folders",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' Identical to FolderPicker except AllowMultiSelect is always True.
            Return Normalize(
                New FilePickerOptions() With {
                    .Mode = FilePickerMode.PickTargets,
                    .Title = title,
                    .InitialPath = initialPath,
                    .Filter = "*.*",
                    .ShowHidden = showHidden,
                    .PrimaryButtonTextOverride = primaryButtonText,
                    .FooterText = footerText,
                    .TargetKinds = FileSystemSelectionKinds.Folder,
                    .AllowMultiSelect = True,
                    .AcceptCurrentPathWhenNoSelection =
                        acceptCurrentPathWhenNoSelection
                })
        End Function

        ''' <summary>
        ''' Creates drive picker options.
        ''' </summary>
        Friend Shared Function DrivePicker(
            Optional ByVal title As String = "Select Drive",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' Drives only. The current-path fallback is always False because this factory has no
            ' parameter for it.
            Return Normalize(
                New FilePickerOptions() With {
                    .Mode = FilePickerMode.PickTargets,
                    .Title = title,
                    .InitialPath = initialPath,
                    .Filter = "*.*",
                    .ShowHidden = showHidden,
                    .PrimaryButtonTextOverride = primaryButtonText,
                    .FooterText = footerText,
                    .TargetKinds = FileSystemSelectionKinds.Drive,
                    .AllowMultiSelect = allowMultiSelect,
                    .AcceptCurrentPathWhenNoSelection = False
                })
        End Function

        ''' <summary>
        ''' Creates combined folder-and-drive targets picker options.
        ''' </summary>
        Friend Shared Function FolderAndDrivePicker(
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = True,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' Folders and drives together. Multi-select follows the caller, with a default of
            ' True.
            Return Normalize(
                New FilePickerOptions() With {
                    .Mode = FilePickerMode.PickTargets,
                    .Title = title,
                    .InitialPath = initialPath,
                    .Filter = "*.*",
                    .ShowHidden = showHidden,
                    .PrimaryButtonTextOverride = primaryButtonText,
                    .FooterText = footerText,
                    .TargetKinds =
                        FileSystemSelectionKinds.Folder Or
                        FileSystemSelectionKinds.Drive,
                    .AllowMultiSelect = allowMultiSelect,
                    .AcceptCurrentPathWhenNoSelection =
                        acceptCurrentPathWhenNoSelection
                })
        End Function

        ''' <summary>
        ''' Creates generic target picker options.
        ''' </summary>
        Friend Shared Function TargetsPicker(
            ByVal targetKinds As FileSystemSelectionKinds,
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' Only an exact None is replaced here; any other value, single flag or combination,
            ' passes through to TargetKinds unchanged. For example, passing Folder yields Folder,
            ' while passing None yields Folder Or Drive. The local copy keeps the parameter itself
            ' untouched, so the substitution is visible only in the options this call builds, and
            ' the check happens before Normalize sees the instance.
            Dim effectiveKinds As FileSystemSelectionKinds = targetKinds

            ' None would mean nothing is selectable, so it becomes Folder Or Drive. Normalize
            ' applies the same rule.
            If effectiveKinds = FileSystemSelectionKinds.None Then
                ' The substitute matches the kinds FolderAndDrivePicker sets, but the two calls
                ' still differ. TargetsPicker(FileSystemSelectionKinds.None) gets single select
                ' from this method's allowMultiSelect default of False. FolderAndDrivePicker()
                ' gets the same Folder Or Drive kinds with multi-select on, since its default is
                ' True.
                effectiveKinds =
                    FileSystemSelectionKinds.Folder Or
                    FileSystemSelectionKinds.Drive
            End If

            ' Every factory in this class builds a fresh FilePickerOptions with an object
            ' initializer and passes it through the private Normalize helper, so no caller of
            ' these methods receives options that skipped the instance's own Normalize call. Mode
            ' is always PickTargets and Filter is fixed here. Title, InitialPath, ShowHidden,
            ' PrimaryButtonTextOverride, FooterText, AllowMultiSelect and
            ' AcceptCurrentPathWhenNoSelection come straight from the parameters. FileName and
            ' ConfirmOverwrite are left at whatever the FilePickerOptions constructor gives them.
            Return Normalize(
                New FilePickerOptions() With {
                    .Mode = FilePickerMode.PickTargets,
                    .Title = title,
                    .InitialPath = initialPath,
                    .Filter = "*.*",
                    .ShowHidden = showHidden,
                    .PrimaryButtonTextOverride = primaryButtonText,
                    .FooterText = footerText,
                    .TargetKinds = effectiveKinds,
                    .AllowMultiSelect = allowMultiSelect,
                    .AcceptCurrentPathWhenNoSelection =
                        acceptCurrentPathWhenNoSelection
                })
        End Function

        ''' <summary>
        ''' Normalizes in place and returns the same instance, not a copy, unlike SafeClone. Nothing
        ''' becomes default options.
        ''' </summary>
        Private Shared Function Normalize(
            ByVal options As FilePickerOptions
        ) As FilePickerOptions
            ' Each factory here passes a newly constructed instance, so in practice options is
            ' kept as is and the If takes its second branch. A Nothing argument instead produces a
            ' default-constructed FilePickerOptions, so the method call on the next line always
            ' has an object to run on and the helper never returns Nothing. The If operator
            ' evaluates only the branch it picks, so no spare instance is built when options is
            ' supplied.
            Dim optNormalized As FilePickerOptions =
                If(options Is Nothing,
                   New FilePickerOptions(),
                   options)

            ' This runs after the object initializer has set every property the calling factory
            ' chose, so the instance-level Normalize sees the final mode, kinds and flags together
            ' and not a half-filled object. The call works on the same reference that was passed
            ' in. Any adjustment it makes therefore shows up in the caller's own variable, not in
            ' a separate copy.
            optNormalized.Normalize()
            ' The returned reference is the argument itself whenever the argument was not Nothing,
            ' so Normalize(x) Is x holds in that case. Only a Nothing argument yields a different,
            ' new object. Callers may chain on the result or keep using their original variable,
            ' and both refer to one normalized instance.
            Return optNormalized
        End Function

    End Class

End Namespace
