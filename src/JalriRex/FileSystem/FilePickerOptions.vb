' Holds the settings a file picker dialog reads (mode, title, starting path, filter, selection
' rules, and button and footer text) and keeps them in combinations each mode allows. The shared
' creator functions forward their arguments to FilePickerOptionsFactory. Clone and SafeClone
' produce independent copies that have already been normalized. Normalize turns Nothing strings
' into empty ones, cleans the filter through NormalizeFilter, and clears flags a mode does not
' use. Properties set directly are not checked until Normalize runs.
Option Strict On
Option Explicit On
Option Infer Off

Namespace JalriRex.FileSystem

    ''' <summary>
    ''' Runtime configuration model for file picker dialogs.
    ''' </summary>
    Public NotInheritable Class FilePickerOptions

        ''' <summary>
        ''' Gets or sets picker mode.
        ''' </summary>
        Public Property Mode As FilePickerMode = FilePickerMode.OpenFile

        ''' <summary>
        ''' Gets or sets dialog title.
        ''' </summary>
        Public Property Title As String = "Select file"

        ''' <summary>
        ''' Gets or sets initial directory path.
        ''' </summary>
        Public Property InitialPath As String = String.Empty

        ''' <summary>
        ''' Gets or sets initial file name used by save mode.
        ''' </summary>
        Public Property FileName As String = String.Empty

        ''' <summary>
        ''' Gets or sets whether multi selection is allowed.
        ''' Used by file modes and target-selection modes.
        ''' </summary>
        Public Property AllowMultiSelect As Boolean = False

        ''' <summary>
        ''' Gets or sets whether hidden entries are included.
        ''' </summary>
        Public Property ShowHidden As Boolean = False

        ''' <summary>
        ''' Gets or sets file filter.
        ''' Multiple extensions must be separated by semicolon.
        ''' </summary>
        Public Property Filter As String = "*.*"

        ''' <summary>
        ''' Gets or sets whether overwrite confirmation is required.
        ''' </summary>
        Public Property ConfirmOverwrite As Boolean = True

        ''' <summary>
        ''' Gets or sets primary button text override.
        ''' Empty string means use theme-default text by picker mode.
        ''' </summary>
        Public Property PrimaryButtonTextOverride As String = String.Empty

        ''' <summary>
        ''' Gets or sets selectable target kinds for PickTargets mode.
        ''' Ignored by file modes.
        ''' </summary>
        Public Property TargetKinds As FileSystemSelectionKinds =
            FileSystemSelectionKinds.Folder Or FileSystemSelectionKinds.Drive

        ''' <summary>
        ''' Gets or sets whether confirm action can fall back to current path
        ''' when no item is selected in PickTargets mode.
        ''' </summary>
        Public Property AcceptCurrentPathWhenNoSelection As Boolean = False

        ''' <summary>
        ''' Gets or sets footer description banner text.
        ''' Empty string hides footer banner.
        ''' </summary>
        Public Property FooterText As String = String.Empty

        ''' <summary>
        ''' Creates open-file options.
        ''' </summary>
        Public Shared Function OpenFile(
            Optional ByVal title As String = "Open File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal primaryButtonText As String = ""
        ) As FilePickerOptions
            ' Every argument is passed through unchanged, and the returned object comes from the
            ' factory rather than from this class's own property initializers.
            Return FilePickerOptionsFactory.OpenFile(
                title,
                initialPath,
                filter,
                showHidden,
                allowMultiSelect,
                footerText,
                primaryButtonText)
        End Function

        ''' <summary>
        ''' Creates save-file options.
        ''' </summary>
        Public Shared Function SaveFile(
            Optional ByVal title As String = "Save File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal fileName As String = "",
            Optional ByVal confirmOverwrite As Boolean = True,
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' Here the factory receives primaryButtonText before footerText, the reverse of
            ' OpenFile's order, so keep these positional arguments aligned with the factory's
            ' parameter order when editing.
            Return FilePickerOptionsFactory.SaveFile(
                title,
                initialPath,
                filter,
                fileName,
                confirmOverwrite,
                showHidden,
                primaryButtonText,
                footerText)
        End Function

        ''' <summary>
        ''' Creates folder picker options.
        ''' </summary>
        Public Shared Function FolderPicker(
            Optional ByVal title As String = "Select Folder",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' Takes no filter or multi-select argument, but does forward
            ' acceptCurrentPathWhenNoSelection.
            Return FilePickerOptionsFactory.FolderPicker(
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText)
        End Function

        ''' <summary>
        ''' Creates multi-folder picker options.
        ''' </summary>
        Public Shared Function MultiFolderPicker(
            Optional ByVal title As String = "Select Folders",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' Same parameters as FolderPicker; only the title default and the factory method
            ' called differ.
            Return FilePickerOptionsFactory.MultiFolderPicker(
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText)
        End Function

        ''' <summary>
        ''' Creates drive picker options.
        ''' </summary>
        Public Shared Function DrivePicker(
            Optional ByVal title As String = "Select Drive",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' Takes allowMultiSelect but not acceptCurrentPathWhenNoSelection, unlike the folder
            ' creators.
            Return FilePickerOptionsFactory.DrivePicker(
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                footerText)
        End Function

        ''' <summary>
        ''' Creates combined folder-and-drive targets picker options.
        ''' </summary>
        Public Shared Function FolderAndDrivePicker(
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = True,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' The only creator whose allowMultiSelect defaults to True.
            Return FilePickerOptionsFactory.FolderAndDrivePicker(
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText)
        End Function

        ''' <summary>
        ''' Creates generic target picker options.
        ''' </summary>
        Public Shared Function TargetsPicker(
            ByVal targetKinds As FileSystemSelectionKinds,
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As FilePickerOptions
            ' targetKinds is the only required parameter among the creators; a None value becomes
            ' Folder Or Drive once Normalize runs.
            Return FilePickerOptionsFactory.TargetsPicker(
                targetKinds,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText)
        End Function

        ''' <summary>
        ''' Creates deep copy.
        ''' </summary>
        Public Function Clone() As FilePickerOptions
            ' Copies every property one by one. All of them are strings, Booleans or enum values,
            ' so the copy shares no mutable state with the original and later edits to either stay
            ' separate.
            Dim optClone As New FilePickerOptions() With {
                .Mode = Me.Mode,
                .Title = Me.Title,
                .InitialPath = Me.InitialPath,
                .FileName = Me.FileName,
                .AllowMultiSelect = Me.AllowMultiSelect,
                .ShowHidden = Me.ShowHidden,
                .Filter = Me.Filter,
                .ConfirmOverwrite = Me.ConfirmOverwrite,
                .PrimaryButtonTextOverride = Me.PrimaryButtonTextOverride,
                .TargetKinds = Me.TargetKinds,
                .AcceptCurrentPathWhenNoSelection = Me.AcceptCurrentPathWhenNoSelection,
                .FooterText = Me.FooterText
            }

            ' A clone is returned with no Nothing strings and a cleaned filter; for example, a
            ' Filter of Nothing comes back as "*.*".
            optClone.Title = If(optClone.Title, String.Empty)
            optClone.InitialPath = If(optClone.InitialPath, String.Empty)
            optClone.FileName = If(optClone.FileName, String.Empty)
            optClone.Filter = NormalizeFilter(optClone.Filter)
            optClone.PrimaryButtonTextOverride =
                If(optClone.PrimaryButtonTextOverride, String.Empty)
            optClone.FooterText = If(optClone.FooterText, String.Empty)
            ' Applies the mode rules to the copy only: cloning SaveFile options whose
            ' AllowMultiSelect is True returns a copy with False, while the original keeps True.
            optClone.Normalize()

            Return optClone
        End Function

        ''' <summary>
        ''' Normalizes mode-dependent options into valid runtime combinations.
        ''' </summary>
        Public Sub Normalize()
            ' Nothing becomes an empty string so readers of these properties never see Nothing;
            ' whitespace-only text is kept as set, and only the filter is trimmed.
            Me.Title = If(Me.Title, String.Empty)
            Me.InitialPath = If(Me.InitialPath, String.Empty)
            Me.FileName = If(Me.FileName, String.Empty)
            ' For example, Nothing, "" or "  " all become "*.*" through NormalizeFilter.
            Me.Filter = NormalizeFilter(Me.Filter)
            Me.PrimaryButtonTextOverride =
                If(Me.PrimaryButtonTextOverride, String.Empty)
            Me.FooterText = If(Me.FooterText, String.Empty)

            ' An empty kinds value is reset to the property's default of Folder Or Drive; this
            ' happens for every mode, not only PickTargets.
            If Me.TargetKinds = FileSystemSelectionKinds.None Then
                Me.TargetKinds =
                    FileSystemSelectionKinds.Folder Or FileSystemSelectionKinds.Drive
            End If

            ' Each branch clears only the flags it names; all other properties, such as FileName
            ' and ConfirmOverwrite, are left as set.
            Select Case Me.Mode
                Case FilePickerMode.OpenFile
                    ' Open-file mode keeps multi-select as set but never falls back to the current
                    ' path when nothing is selected.
                    Me.AcceptCurrentPathWhenNoSelection = False

                Case FilePickerMode.SaveFile
                    ' Save mode works with one file name, so both multi-select and the
                    ' current-path fallback are turned off.
                    Me.AllowMultiSelect = False
                    Me.AcceptCurrentPathWhenNoSelection = False

                ' PickTargets keeps AllowMultiSelect and AcceptCurrentPathWhenNoSelection exactly
                ' as the caller set them.
                Case FilePickerMode.PickTargets
                    If Me.TargetKinds = FileSystemSelectionKinds.None Then
                        Me.TargetKinds =
                            FileSystemSelectionKinds.Folder Or
                            FileSystemSelectionKinds.Drive
                    End If

                Case Else
                    ' An undefined enum value, for example CType(99, FilePickerMode), is reset to
                    ' OpenFile with single selection and no current-path fallback.
                    Me.Mode = FilePickerMode.OpenFile
                    Me.AllowMultiSelect = False
                    Me.AcceptCurrentPathWhenNoSelection = False

            End Select
        End Sub

        ''' <summary>
        ''' Safely clones and normalizes runtime options.
        ''' </summary>
        Public Shared Function SafeClone(ByVal options As FilePickerOptions) As FilePickerOptions
            ' A Nothing argument yields default-initialized options (OpenFile, "Select file",
            ' filter "*.*"); otherwise the input is only read by Clone, so the caller's object is
            ' left unmodified.
            Dim optSafe As FilePickerOptions =
                If(options Is Nothing,
                   New FilePickerOptions(),
                   options.Clone())

            ' Normalizing here gives the default-constructed branch the same guarantees as the
            ' cloned branch.
            optSafe.Normalize()
            Return optSafe
        End Function

        ''' <summary>
        ''' Normalizes filter string into semicolon-separated token list.
        ''' </summary>
        Public Shared Function NormalizeFilter(ByVal filter As String) As String
            ' Nothing, empty and whitespace-only input all mean every file.
            If String.IsNullOrWhiteSpace(filter) Then
                Return "*.*"
            End If

            Dim rawText As String = filter.Trim()
            If String.IsNullOrWhiteSpace(rawText) Then
                Return "*.*"
            End If

            ' Only semicolons separate tokens, so a comma-separated value such as "*.txt,*.log"
            ' stays a single token.
            Dim tokens As String() =
                rawText.Split(
                    New Char() {";"c},
                    StringSplitOptions.RemoveEmptyEntries)

            ' RemoveEmptyEntries makes text consisting only of semicolons, such as ";;", produce
            ' no tokens at all.
            If tokens Is Nothing OrElse tokens.Length = 0 Then
                Return "*.*"
            End If

            Dim lstNormalized As New List(Of String)()
            For Each token As String In tokens
                ' Each token loses outer spaces but keeps inner ones, and whitespace-only pieces
                ' such as the middle of "a; ;b" are skipped.
                Dim text As String = If(token, String.Empty).Trim()
                If String.IsNullOrWhiteSpace(text) Then
                    Continue For
                End If

                ' A bare "*" is widened to "*.*" so both spellings collapse into one entry.
                If String.Equals(text, "*", StringComparison.Ordinal) Then
                    text = "*.*"
                End If

                ' Duplicates are compared ignoring case, and the first spelling wins. Traced
                ' example: " *.txt; * ;*.TXT;;*.log " splits to "*.txt", "*", "*.TXT" and "*.log",
                ' which gives "*.txt;*.*;*.log".
                If Not lstNormalized.Contains(text, StringComparer.OrdinalIgnoreCase) Then
                    lstNormalized.Add(text)
                End If
            Next

            ' Reached when every token was whitespace; for example, "; ;" splits into one blank
            ' piece that is skipped.
            If lstNormalized.Count = 0 Then
                Return "*.*"
            End If

            ' Tokens are rejoined with ";" and no spaces, in the order they were first seen.
            Return String.Join(";", lstNormalized)
        End Function

    End Class

End Namespace
