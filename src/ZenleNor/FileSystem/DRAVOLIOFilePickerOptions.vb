' Holds every setting for one file-picker session and keeps them consistent. The shared OpenFile,
' SaveFile and picker methods pass their arguments to FilePickerOptionsFactory, which builds an
' instance and runs Normalize on it before returning it. Normalize replaces Nothing strings with
' empty ones and cleans the filter through NormalizeFilter. It also restores an empty TargetKinds
' to Folder Or Drive and clears the flags the chosen Mode does not allow. Clone and SafeClone
' return normalized copies, so the caller can change a copy without affecting the instance it came
' from.
Namespace ZenleNor.FileSystem

    Public NotInheritable Class DRAVOLIOFilePickerOptions

        ''' <summary>
        ''' Mode decides which flags Normalize keeps. Normalize turns any value other than OpenFile,
        ''' SaveFile or PickTargets back into OpenFile.
        ''' </summary>
        Public Property Mode As DRAVOLIOFilePickerMode = DRAVOLIOFilePickerMode.OpenFile

        Public Property Title As String = "Select file"

        Public Property InitialPath As String = String.Empty

        Public Property FileName As String = String.Empty

        Public Property AllowMultiSelect As Boolean = False

        Public Property ShowHidden As Boolean = False

        ''' <summary>
        ''' Holds patterns separated by semicolons. NormalizeFilter trims them, drops
        ''' case-insensitive duplicates and turns a bare '*' into '*.*'.
        ''' </summary>
        Public Property Filter As String = "*.*"

        Public Property ConfirmOverwrite As Boolean = True

        Public Property PrimaryButtonTextOverride As String = String.Empty

        ''' <summary>
        ''' These are bit flags, and zero is not kept: Normalize and TargetsPicker both replace it
        ''' with this same Folder Or Drive pair.
        ''' </summary>
        Public Property TargetKinds As DRAVOLIOFileSystemSelectionKinds =
            DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive

        ''' <summary>
        ''' Normalize forces this to False for OpenFile, SaveFile and unknown modes, so True
        ''' survives only in PickTargets mode.
        ''' </summary>
        Public Property AcceptCurrentPathWhenNoSelection As Boolean = False

        Public Property FooterText As String = String.Empty

        ''' <summary>
        ''' Delegates to FilePickerOptionsFactory.OpenFile. The returned instance is already
        ''' normalized, so multi-select is kept but accepting the current path is not.
        ''' </summary>
        Public Shared Function OpenFile(
        Optional title As String = "Open File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional footerText As String = "",
        Optional primaryButtonText As String = "") As DRAVOLIOFilePickerOptions

            Return FilePickerOptionsFactory.OpenFile(
                title:=title,
                initialPath:=initialPath,
                filter:=filter,
                showHidden:=showHidden,
                allowMultiSelect:=allowMultiSelect,
                footerText:=footerText,
                primaryButtonText:=primaryButtonText)
        End Function

        ''' <summary>
        ''' Only single selection is possible here: the factory sets AllowMultiSelect to False, and
        ''' Normalize does the same again for SaveFile mode.
        ''' </summary>
        Public Shared Function SaveFile(
        Optional title As String = "Save File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional fileName As String = "",
        Optional confirmOverwrite As Boolean = True,
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            Return FilePickerOptionsFactory.SaveFile(
                title:=title,
                initialPath:=initialPath,
                filter:=filter,
                fileName:=fileName,
                confirmOverwrite:=confirmOverwrite,
                showHidden:=showHidden,
                primaryButtonText:=primaryButtonText,
                footerText:=footerText)
        End Function

        ''' <summary>
        ''' The folder and drive methods from here on all use PickTargets mode with the filter fixed
        ''' at '*.*'. They differ in TargetKinds, in multi-select and in whether the current path
        ''' may be accepted.
        ''' </summary>
        Public Shared Function FolderPicker(
        Optional title As String = "Select Folder",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            Return FilePickerOptionsFactory.FolderPicker(
                title:=title,
                initialPath:=initialPath,
                showHidden:=showHidden,
                primaryButtonText:=primaryButtonText,
                acceptCurrentPathWhenNoSelection:=acceptCurrentPathWhenNoSelection,
                footerText:=footerText)
        End Function

        Public Shared Function MultiFolderPicker(
        Optional title As String = "Select Folders",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            Return FilePickerOptionsFactory.MultiFolderPicker(
                title:=title,
                initialPath:=initialPath,
                showHidden:=showHidden,
                primaryButtonText:=primaryButtonText,
                acceptCurrentPathWhenNoSelection:=acceptCurrentPathWhenNoSelection,
                footerText:=footerText)
        End Function

        Public Shared Function DrivePicker(
        Optional title As String = "Select Drive",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            Return FilePickerOptionsFactory.DrivePicker(
                title:=title,
                initialPath:=initialPath,
                showHidden:=showHidden,
                allowMultiSelect:=allowMultiSelect,
                primaryButtonText:=primaryButtonText,
                footerText:=footerText)
        End Function

        Public Shared Function FolderAndDrivePicker(
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = True,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            Return FilePickerOptionsFactory.FolderAndDrivePicker(
                title:=title,
                initialPath:=initialPath,
                showHidden:=showHidden,
                allowMultiSelect:=allowMultiSelect,
                primaryButtonText:=primaryButtonText,
                acceptCurrentPathWhenNoSelection:=acceptCurrentPathWhenNoSelection,
                footerText:=footerText)
        End Function

        ''' <summary>
        ''' The factory widens a targetKinds of zero to Folder Or Drive, so an empty flag set still
        ''' produces a usable picker.
        ''' </summary>
        Public Shared Function TargetsPicker(
        targetKinds As DRAVOLIOFileSystemSelectionKinds,
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "") As DRAVOLIOFilePickerOptions

            Return FilePickerOptionsFactory.TargetsPicker(
                targetKinds:=targetKinds,
                title:=title,
                initialPath:=initialPath,
                showHidden:=showHidden,
                allowMultiSelect:=allowMultiSelect,
                primaryButtonText:=primaryButtonText,
                acceptCurrentPathWhenNoSelection:=acceptCurrentPathWhenNoSelection,
                footerText:=footerText)
        End Function

        ''' <summary>
        ''' Copies each property with Nothing strings turned into empty ones, then normalizes the
        ''' copy, so the clone can differ from its source. For example, a source with Mode SaveFile
        ''' and AllowMultiSelect True yields a clone with AllowMultiSelect False, while the source
        ''' stays unchanged.
        ''' </summary>
        Public Function Clone() As DRAVOLIOFilePickerOptions
            Dim Result As New DRAVOLIOFilePickerOptions With {
                .Mode = Mode,
                .Title = If(Title, String.Empty),
                .InitialPath = If(InitialPath, String.Empty),
                .FileName = If(FileName, String.Empty),
                .AllowMultiSelect = AllowMultiSelect,
                .ShowHidden = ShowHidden,
                .Filter = NormalizeFilter(Filter),
                .ConfirmOverwrite = ConfirmOverwrite,
                .PrimaryButtonTextOverride = If(PrimaryButtonTextOverride, String.Empty),
                .TargetKinds = TargetKinds,
                .AcceptCurrentPathWhenNoSelection = AcceptCurrentPathWhenNoSelection,
                .FooterText = If(FooterText, String.Empty)
            }

            Result.Normalize()
            Return Result
        End Function

        ''' <summary>
        ''' Changes this instance in place, and calling it again gives the same result. Afterwards
        ''' no string property is Nothing and the filter is never empty.
        ''' </summary>
        Public Sub Normalize()
            Title = If(Title, String.Empty)
            InitialPath = If(InitialPath, String.Empty)
            FileName = If(FileName, String.Empty)
            Filter = NormalizeFilter(Filter)
            PrimaryButtonTextOverride = If(PrimaryButtonTextOverride, String.Empty)
            FooterText = If(FooterText, String.Empty)

            ' This runs before the Mode switch, so every mode ends with a non-zero TargetKinds,
            ' not only PickTargets.
            If TargetKinds = 0 Then
                TargetKinds = DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive
            End If

            Select Case Mode

                Case DRAVOLIOFilePickerMode.OpenFile
                    AcceptCurrentPathWhenNoSelection = False

                ' Save mode names a single file, so multi-select is switched off even if the
                ' caller asked for it.
                Case DRAVOLIOFilePickerMode.SaveFile
                    AllowMultiSelect = False
                    AcceptCurrentPathWhenNoSelection = False

                Case DRAVOLIOFilePickerMode.PickTargets
                    If TargetKinds = 0 Then
                        TargetKinds = DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive
                    End If

                ' An undefined Mode value, such as one cast from an arbitrary integer, is reset to
                ' OpenFile with single selection and without accepting the current path.
                Case Else
                    Mode = DRAVOLIOFilePickerMode.OpenFile
                    AllowMultiSelect = False
                    AcceptCurrentPathWhenNoSelection = False
            End Select
        End Sub

        ''' <summary>
        ''' Always returns an instance the caller owns. Nothing becomes a fresh default instance and
        ''' anything else becomes a normalized Clone. The second Normalize leaves a clone unchanged,
        ''' because repeating Normalize reaches the same state.
        ''' </summary>
        Friend Shared Function SafeClone(
        options As DRAVOLIOFilePickerOptions) As DRAVOLIOFilePickerOptions

            Dim Result As DRAVOLIOFilePickerOptions = If(options Is Nothing,
                                                    New DRAVOLIOFilePickerOptions(),
                                                    options.Clone())

            Result.Normalize()
            Return Result
        End Function

        ''' <summary>
        ''' Example: ' *.txt ; * ;*.TXT;; ' trims to '*.txt ; * ;*.TXT;;' and splits into '*.txt ',
        ''' ' * ' and '*.TXT'. The loop trims these to '*.txt' and '*', rewrites '*' as '*.*', and
        ''' drops '*.TXT' as a case-insensitive duplicate, giving '*.txt;*.*'. Of any duplicates,
        ''' the spelling seen first is the one kept.
        ''' </summary>
        Friend Shared Function NormalizeFilter(filter As String) As String
            If String.IsNullOrWhiteSpace(filter) Then Return "*.*"

            Dim CleanFilter As String = filter.Trim()
            If String.IsNullOrWhiteSpace(CleanFilter) Then Return "*.*"

            Dim Parts() As String = CleanFilter.Split(
                New Char() {";"c},
                StringSplitOptions.RemoveEmptyEntries)

            ' A filter made only of separators, such as ';;', leaves no parts and falls back to
            ' '*.*'.
            If Parts Is Nothing OrElse Parts.Length = 0 Then Return "*.*"

            Dim ResultParts As New List(Of String)

            For Each Part In Parts
                Dim Value As String = If(Part, String.Empty).Trim()
                ' RemoveEmptyEntries keeps whitespace-only parts, such as the ' ' in '*.txt;
                ' ;*.log', so they are skipped here.
                If String.IsNullOrWhiteSpace(Value) Then Continue For

                If String.Equals(Value, "*", StringComparison.Ordinal) Then
                    Value = "*.*"
                End If

                If Not ResultParts.Contains(Value,
                                            StringComparer.OrdinalIgnoreCase) Then
                    ResultParts.Add(Value)
                End If
            Next

            ' Reached when every part was whitespace, as in '; ;', so the result is never an empty
            ' string.
            If ResultParts.Count = 0 Then Return "*.*"

            Return String.Join(";", ResultParts)
        End Function

    End Class

End Namespace
