' Wraps one file browser as a dialog-level file picker that handles the open-file, save-file and
' pick-targets modes, and reports the outcome to a host dialog through events. The constructor
' takes an option set, derives two policies from it, configures the browser, places it at the
' initial path and subscribes to the browser's events. From then on, the host calls the public
' actions, and the controller navigates the browser and records picker-level history. Browser
' events feed back into the save-file name and into StateChanged notifications. Acceptance is
' rebuilt from the current selection, path and save name each time it is asked for. Accepted fires
' only when the built result reports Accepted.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Linq
Imports ZenleNor.Diagnostics
Imports ZenleNor.FileSystem
Imports ZenleNor.General

Namespace ZenleNor.Components

#Region "File picker result event args"

    ''' <summary>
    ''' Provides result data for file picker acceptance events.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFilePickerResultEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Set once by the constructor and never reassigned, so every handler sees the same result
        ''' object that was passed in.
        ''' </summary>
        Public ReadOnly Property Result As DRAVOLIOFilePickerResult

        ''' <summary>
        ''' Friend, so only code in this assembly can create these args; the null check lets
        ''' Accepted handlers rely on Result never being Nothing.
        ''' </summary>
        Friend Sub New(result As DRAVOLIOFilePickerResult)
            If result Is Nothing Then
                Throw New ArgumentNullException(NameOf(result))
            End If

            ' Writes the compiler-generated backing field of the read-only auto-property, which is
            ' the only way to set it after declaration.
            Me._Result = result
        End Sub

    End Class

#End Region

#Region "File picker controller"

    ''' <summary>
    ''' Owns the selector file browser and translates raw browser events into
    ''' picker-specific decisions such as accept, cancel, navigation, state
    ''' changes, and final result construction.
    '''
    ''' This controller does not draw the host-specific composite dialog UI and
    ''' does not modify the generic DRAVOLIOFileBrowser contract.
    ''' </summary>
    ''' <remarks>
    ''' Architectural position:
    ''' DRAVOLIOFileBrowser -> FilePickerController -> Host selector dialog UI
    '''
    ''' Responsibilities:
    ''' - own one internal DRAVOLIOFileBrowser instance
    ''' - initialize browser mode and options consistently
    ''' - enforce picker-specific selection acceptance rules
    ''' - convert browser selection into DRAVOLIOFilePickerResult
    ''' - provide picker-facing state for dialog footer orchestration
    ''' - manage picker navigation history
    '''
    ''' Non-responsibilities:
    ''' - concrete windowing or drawing
    ''' - title bar dragging and hit-testing
    ''' - scrollbar rendering and scrolling math
    ''' - toolbar rendering and viewport layout
    ''' - tooltip rendering
    ''' - generic filesystem traversal internals
    ''' </remarks>
    Friend NotInheritable Class FilePickerController
        Implements IDisposable

        ''' <summary>
        ''' Created and owned by the controller for its whole lifetime, and disposed with it; the
        ''' host reads it through Browser for list rendering.
        ''' </summary>
        Private ReadOnly _browser As DRAVOLIOFileBrowser
        ''' <summary>
        ''' The SafeClone result of the caller's options, normalized once in the constructor; every
        ''' mode, title and policy decision reads from this object.
        ''' </summary>
        Private ReadOnly _options As DRAVOLIOFilePickerOptions
        ''' <summary>
        ''' Decides what may be returned as a result and what activation navigates into, separately
        ''' from what the browser lets the user highlight.
        ''' </summary>
        Private ReadOnly _pickerPolicy As FilePickerSelectionPolicy
        ''' <summary>
        ''' Decides which rows the browser allows to be selected; SelectFirst consults it too.
        ''' </summary>
        Private ReadOnly _browserSelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
        ''' <summary>
        ''' Picker-level back/forward stack of browser paths, fed only by NavigateToCore and
        ''' consumed by GoBack and GoForward.
        ''' </summary>
        Private ReadOnly _history As DRAVOLIONavigationHistory(Of String)

        ''' <summary>
        ''' Never Nothing: the constructor, the setter and the handlers store an empty string or an
        ''' entry name; CanAcceptSaveFile and BuildSaveFileResult trim it before use.
        ''' </summary>
        Private _saveFileName As String
        ''' <summary>
        ''' Set at the start of Dispose; public actions then throw, and browser event handlers
        ''' return early.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Tracks whether the three browser handlers are attached, so wiring and unwiring each
        ''' happen at most once per state.
        ''' </summary>
        Private _eventsWired As Boolean

        ''' <summary>
        ''' Raised both by AcceptSelection and directly by item activation in open-file and
        ''' pick-targets modes, always with a result whose Accepted flag is true.
        ''' </summary>
        Friend Event Accepted As EventHandler(Of DRAVOLIOFilePickerResultEventArgs)
        Friend Event Cancelled As EventHandler
        ''' <summary>
        ''' Raised after navigation, refresh, save-name edits and browser selection or path changes,
        ''' so the host can re-read CanAccept, CanGoBack, SaveFileName and similar state.
        ''' </summary>
        Friend Event StateChanged As EventHandler

        #Region "Construction"

        ''' <summary>
        ''' Passing Nothing as provider leaves the browser on whatever provider it creates by
        ''' default.
        ''' </summary>
        Friend Sub New(options As DRAVOLIOFilePickerOptions)
            Me.New(options, Nothing)
        End Sub

        Friend Sub New(options As DRAVOLIOFilePickerOptions, provider As IFileSystemProvider)
            ' The history is given a predicate that is true only for a Nothing path.
            _history = New DRAVOLIONavigationHistory(Of String)(
            Function(path) path Is Nothing)
            _saveFileName = String.Empty

            ' Every later step reads the normalized copy, so policies and browser settings all
            ' derive from the same values.
            Me._options = DRAVOLIOFilePickerOptions.SafeClone(options)
            Me._options.Normalize()

            ' Both policies are derived only after Normalize, so they agree with the option values
            ' stored in _options.
            Me._pickerPolicy = FilePickerSelectionPolicy.CreateForOptions(Me._options)
            Me._browserSelectionPolicy = CreateBrowserSelectionPolicy(Me._options)

            ' Selection policy, hidden-file visibility and filter are applied before any path is
            ' loaded, so the first listing already honours them.
            Me._browser = New DRAVOLIOFileBrowser()
            Me._browser.SelectionPolicy = Me._browserSelectionPolicy
            Me._browser.ShowHidden = Me._options.ShowHidden
            Me._browser.Filter = Me._options.Filter

            ' Apply caller-injected provider to browser when provided.
            ' When null, DRAVOLIOFileBrowser uses its default provider.
            If provider IsNot Nothing Then
                Me._browser.Provider = provider
            End If

            ' In save mode the caller's FileName seeds the editable name; ApplyInitialPath may
            ' then replace it with the file name of an existing initial file.
            If Me._options.Mode = DRAVOLIOFilePickerMode.SaveFile Then
                Me._saveFileName = If(Me._options.FileName, String.Empty)
            End If

            ' Has to run after the provider is assigned, because it asks the browser's provider
            ' whether the initial path exists.
            ApplyInitialPath()
            ' Handlers are attached only after the initial path is applied, so any browser events
            ' raised while loading the first location reach no handler here.
            WireEvents()
            RaiseStateChanged()
        End Sub

        #End Region

        #Region "Public state"

        ''' <summary>
        ''' Gets the internal browser used by the selector dialog for list rendering.
        ''' </summary>
        Friend ReadOnly Property Browser As DRAVOLIOFileBrowser
            Get
                Return Me._browser
            End Get
        End Property

        ''' <summary>
        ''' Gets the normalized immutable-by-convention option snapshot controlling this picker.
        ''' </summary>
        Friend ReadOnly Property Options As DRAVOLIOFilePickerOptions
            Get
                Return Me._options
            End Get
        End Property

        ''' <summary>
        ''' Gets the picker-level selection policy controlling final accept and cancel rules.
        ''' </summary>
        Friend ReadOnly Property SelectionPolicy As FilePickerSelectionPolicy
            Get
                Return Me._pickerPolicy
            End Get
        End Property

        ''' <summary>
        ''' Gets the browser-level selection policy initialized from current options.
        ''' </summary>
        Friend ReadOnly Property BrowserSelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
            Get
                Return Me._browserSelectionPolicy
            End Get
        End Property

        ''' <summary>
        ''' Gets whether dialog-level back navigation is currently available.
        ''' </summary>
        Friend ReadOnly Property CanGoBack As Boolean
            Get
                Return Me._history.CanGoBack
            End Get
        End Property

        ''' <summary>
        ''' Gets whether dialog-level forward navigation is currently available.
        ''' </summary>
        Friend ReadOnly Property CanGoForward As Boolean
            Get
                Return Me._history.CanGoForward
            End Get
        End Property


        ''' <summary>
        ''' Gets or sets the current save-file name or editable file name state.
        ''' </summary>
        Friend Property SaveFileName As String
            Get
                Return Me._saveFileName
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                If String.Equals(Me._saveFileName, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                Me._saveFileName = normalized
                RaiseStateChanged()
            End Set
        End Property

        ''' <summary>
        ''' Gets the dialog title after applying mode-aware default fallback.
        ''' </summary>
        Friend ReadOnly Property DialogTitle As String
            Get
                ' Whitespace-only titles count as absent; for example, a title of "  " in
                ' open-file mode with multi-select on yields "Select Files".
                If Not String.IsNullOrWhiteSpace(Me._options.Title) Then
                    Return Me._options.Title
                End If

                Select Case Me._options.Mode
                    Case DRAVOLIOFilePickerMode.OpenFile
                        Return If(Me._options.AllowMultiSelect, "Select Files", "Select File")

                    Case DRAVOLIOFilePickerMode.SaveFile
                        Return "Save File"

                    Case DRAVOLIOFilePickerMode.PickTargets
                        Return "Select Targets"

                    Case Else
                        Return "File Picker"
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Gets the primary action button text after applying mode-aware default fallback.
        ''' </summary>
        Friend ReadOnly Property PrimaryButtonText As String
            Get
                ' Same fallback rule as DialogTitle: an override consisting only of whitespace is
                ' ignored and the mode default is used.
                If Not String.IsNullOrWhiteSpace(Me._options.PrimaryButtonTextOverride) Then
                    Return Me._options.PrimaryButtonTextOverride
                End If

                Select Case Me._options.Mode
                    Case DRAVOLIOFilePickerMode.OpenFile
                        Return "Select"

                    Case DRAVOLIOFilePickerMode.SaveFile
                        Return "Save"

                    Case DRAVOLIOFilePickerMode.PickTargets
                        Return "Select"

                    Case Else
                        Return "OK"
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Gets whether this controller is operating as a save-file dialog.
        ''' </summary>
        Friend ReadOnly Property IsSaveMode As Boolean
            Get
                Return Me._options.Mode = DRAVOLIOFilePickerMode.SaveFile
            End Get
        End Property

        ''' <summary>
        ''' Gets the current browser path.
        ''' </summary>
        Friend ReadOnly Property CurrentPath As String
            Get
                ' When the browser is present, its CurrentPath is returned unchanged, so it may be
                ' empty when the browser is showing roots.
                If Me._browser Is Nothing Then
                    Return String.Empty
                End If

                Return Me._browser.CurrentPath
            End Get
        End Property

        ''' <summary>
        ''' Gets the current active browser item.
        ''' </summary>
        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                If Me._browser Is Nothing Then
                    Return Nothing
                End If

                Return Me._browser.SelectedItem
            End Get
        End Property

        ''' <summary>
        ''' Gets all currently selected browser items.
        ''' </summary>
        Friend ReadOnly Property SelectedItems As List(Of FileSystemEntry)
            Get
                If Me._browser Is Nothing Then
                    Return New List(Of FileSystemEntry)()
                End If

                ' ToList builds a new list on every read, so callers can modify it without
                ' touching the browser's own selection.
                Return Me._browser.SelectedItems.ToList()
            End Get
        End Property

        ''' <summary>
        ''' Gets whether the dialog can currently accept the current selection or state.
        ''' </summary>
        Friend ReadOnly Property CanAccept As Boolean
            Get
                ' Each read is recomputed: it walks the selection through the picker policy and
                ' may query the provider, so hosts polling it on every StateChanged pay that cost
                ' each time.
                Select Case Me._options.Mode
                    Case DRAVOLIOFilePickerMode.OpenFile
                        Return GetAcceptedSelectedEntries().Count > 0

                    Case DRAVOLIOFilePickerMode.PickTargets
                        ' Mirrors BuildTargetsResult: selected returnable entries win, and the
                        ' current folder counts only when the picker policy allows it with no
                        ' selection.
                        Return GetAcceptedSelectedEntries().Count > 0 OrElse CanAcceptCurrentPath()

                    Case DRAVOLIOFilePickerMode.SaveFile
                        Return CanAcceptSaveFile()

                    Case Else
                        Return False
                End Select
            End Get
        End Property

        #End Region

        #Region "Public actions"

        ''' <summary>
        ''' Attempts to accept the current selection or state and builds the final result snapshot.
        ''' </summary>
        Friend Function AcceptSelection() As DRAVOLIOFilePickerResult
            ThrowIfDisposed()

            ' The result is returned even when it is not accepted (for example a Cancelled result
            ' when nothing qualifies), so callers must check Accepted themselves.
            Dim result As DRAVOLIOFilePickerResult = BuildResult()
            If result IsNot Nothing AndAlso result.Accepted Then
                RaiseEvent Accepted(Me, New DRAVOLIOFilePickerResultEventArgs(result))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Cancels the current dialog interaction.
        ''' </summary>
        Friend Sub CancelSelection()
            ThrowIfDisposed()
            ' Only notifies listeners; selection, save name, path and history are left as they
            ' are.
            RaiseEvent Cancelled(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Navigates to the requested folder path.
        ''' </summary>
        Friend Sub NavigateTo(path As String)
            ThrowIfDisposed()
            ' Nothing is treated as an empty path, which NavigateToCore turns into a roots load;
            ' the current path is recorded in history first.
            NavigateToCore(If(path, String.Empty), True)
        End Sub

        ''' <summary>
        ''' Reloads provider roots.
        ''' </summary>
        Friend Sub LoadRoots()
            ThrowIfDisposed()
            ' Goes through NavigateToCore, so the move is recorded in history, and nothing happens
            ' when the browser's current path is already empty.
            NavigateToCore(String.Empty, True)
        End Sub

        ''' <summary>
        ''' Navigates backward using picker-level history.
        ''' </summary>
        Friend Function GoBack() As Boolean
            ThrowIfDisposed()

            Dim target As String = Nothing
            ' The current path is handed to the history before moving; when the history has
            ' nothing to go back to, no navigation or state event happens.
            If Not Me._history.TryMoveBack(Me._browser.CurrentPath, target) Then
                Return False
            End If

            ' recordCurrent is False because the history call above already received the current
            ' path, and recording again would add a duplicate entry.
            NavigateToCore(If(target, String.Empty), False)
            Return True
        End Function

        ''' <summary>
        ''' Navigates forward using picker-level history.
        ''' </summary>
        Friend Function GoForward() As Boolean
            ThrowIfDisposed()

            Dim target As String = Nothing
            If Not Me._history.TryMoveForward(Me._browser.CurrentPath, target) Then
                Return False
            End If

            ' Same pattern as GoBack, including a Nothing target mapping to a roots load.
            NavigateToCore(If(target, String.Empty), False)
            Return True
        End Function

        ''' <summary>
        ''' Navigates to the parent directory.
        ''' </summary>
        Friend Sub NavigateUp()
            ThrowIfDisposed()

            If Me._browser Is Nothing OrElse Me._browser.Provider Is Nothing Then
                Return
            End If

            ' An empty current path means the browser is at roots, so there is no parent to move
            ' to.
            If String.IsNullOrWhiteSpace(Me._browser.CurrentPath) Then
                Return
            End If

            Dim parentPath As String = Me._browser.Provider.GetParentPath(Me._browser.CurrentPath)

            ' When the provider reports no parent (for example at a drive root), the picker falls
            ' back to the roots list; both branches go through public methods and so are recorded
            ' in history.
            If String.IsNullOrWhiteSpace(parentPath) Then
                LoadRoots()
                Return
            End If

            NavigateTo(parentPath)
        End Sub

        ''' <summary>
        ''' Refreshes the current directory listing.
        ''' </summary>
        Friend Sub RefreshItems()
            ThrowIfDisposed()

            If Me._browser Is Nothing Then
                Return
            End If

            Me._browser.RefreshItems()
            ' State is announced even if the refreshed listing is identical, so hosts always
            ' re-evaluate after a manual refresh.
            RaiseStateChanged()
        End Sub

        ''' <summary>
        ''' Selects the first selectable entry in the current directory.
        ''' </summary>
        Friend Sub SelectFirst()
            ThrowIfDisposed()

            If Me._browser Is Nothing Then
                Return
            End If

            If Me._browser.Items.Count <= 0 Then
                Me._browser.ClearSelection()
                Return
            End If

            ' Scans in display order and stops at the first entry the browser policy accepts; for
            ' example, if entries 0 and 1 are rejected and entry 2 is accepted, only index 2 is
            ' selected and scrolled into view.
            For i As Integer = 0 To Me._browser.Items.Count - 1
                Dim entry As FileSystemEntry = Me._browser.Items(i)
                If Me._browserSelectionPolicy IsNot Nothing AndAlso
                   Me._browserSelectionPolicy.CanSelect(entry) Then
                    Me._browser.SelectOnly(i)
                    Me._browser.EnsureVisible(i)
                    Return
                End If
            Next

            ' Reached when no entry is selectable, so a previous selection never survives a failed
            ' SelectFirst.
            Me._browser.ClearSelection()
        End Sub

        ''' <summary>
        ''' Copies the selected file name into SaveFileName when applicable.
        ''' </summary>
        Friend Sub UseSelectedFileNameForSave()
            ThrowIfDisposed()

            If Me._options.Mode <> DRAVOLIOFilePickerMode.SaveFile Then
                Return
            End If

            Dim selected As FileSystemEntry = Me._browser.SelectedItem
            If selected Is Nothing Then
                Return
            End If

            If selected.IsFile Then
                ' Assigned through the property, so StateChanged fires only when the name actually
                ' differs; folders and drives leave the typed name alone.
                SaveFileName = selected.Name
            End If
        End Sub

        #End Region

        #Region "Private initialization"

        ''' <summary>
        ''' Fallback chain: no provider or a blank path loads roots, an existing directory is opened
        ''' as is, and an existing file opens its parent folder; anything else, including a provider
        ''' exception, ends in a roots load.
        ''' </summary>
        Private Sub ApplyInitialPath()
            If Me._browser Is Nothing OrElse Me._browser.Provider Is Nothing Then
                If Me._browser IsNot Nothing Then
                    Me._browser.LoadRoots()
                End If
                Return
            End If

            ' Trimmed before any existence check, so " C:\Data " is probed as "C:\Data".
            Dim requested As String = If(Me._options.InitialPath, String.Empty).Trim()

            If String.IsNullOrWhiteSpace(requested) Then
                Me._browser.LoadRoots()
                Return
            End If

            Dim provider As IFileSystemProvider = Me._browser.Provider

            Try
                If provider.DirectoryExists(requested) Then
                    ' Set directly on the browser rather than through NavigateToCore, so the
                    ' initial location never becomes a history entry.
                    Me._browser.CurrentPath = requested
                    Return
                End If

                If provider.FileExists(requested) Then
                    Dim parent As String = provider.GetParentPath(requested)
                    If Not String.IsNullOrWhiteSpace(parent) AndAlso
                       provider.DirectoryExists(parent) Then
                        Me._browser.CurrentPath = parent
                        If Me._options.Mode = DRAVOLIOFilePickerMode.SaveFile Then
                            ' Path.GetFileName takes the last segment of the requested path; for
                            ' "C:\Docs\a.txt" the browser opens "C:\Docs" and the save name
                            ' becomes "a.txt", replacing any FileName option.
                            Me._saveFileName = Path.GetFileName(requested)
                        End If
                        Return
                    End If
                End If
            Catch ex As Exception
                ' Provider failures while probing the initial path are swallowed here, and
                ' execution continues to the roots load below.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex, Nothing, NameOf(ApplyInitialPath), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Control\FilePickerController.vb", 364)
            End Try

            Me._browser.LoadRoots()
        End Sub

        ''' <summary>
        ''' Single entry point for picker-driven navigation: it skips moves to the same place,
        ''' optionally records the old path and then notifies listeners.
        ''' </summary>
        Private Sub NavigateToCore(path As String, recordCurrent As Boolean)
            If Me._browser Is Nothing Then
                Return
            End If

            Dim target As String = If(path, String.Empty)
            Dim current As String = If(Me._browser.CurrentPath, String.Empty)

            ' The comparison ignores case, so a request for "c:\data" while at "C:\Data" does
            ' nothing, with no history entry and no StateChanged.
            If String.Equals(current, target, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            If recordCurrent Then
                ' Records the path being left, not the target, so GoBack can return to it; back
                ' and forward moves pass False to avoid recording twice.
                Me._history.RecordNavigation(current)
            End If

            ' A blank target means the roots view rather than a folder path.
            If String.IsNullOrWhiteSpace(target) Then
                Me._browser.LoadRoots()
            Else
                Me._browser.CurrentPath = target
            End If
            RaiseStateChanged()
        End Sub

        #End Region

        #Region "Private result building"

        Private Function BuildResult() As DRAVOLIOFilePickerResult
            Select Case Me._options.Mode
                Case DRAVOLIOFilePickerMode.OpenFile
                    Return BuildOpenFileResult()

                Case DRAVOLIOFilePickerMode.PickTargets
                    Return BuildTargetsResult()

                Case DRAVOLIOFilePickerMode.SaveFile
                    Return BuildSaveFileResult()
            End Select

            ' Reached only for a mode none of the cases cover; such a mode never produces an
            ' accepted result.
            Return DRAVOLIOFilePickerResult.Cancelled()
        End Function

        Private Function BuildOpenFileResult() As DRAVOLIOFilePickerResult
            Dim entries As List(Of FileSystemEntry) = GetAcceptedSelectedEntries()
            ' Paths keep the order of the browser's SelectedItems, after filtering by the picker
            ' policy.
            Return DRAVOLIOFilePickerResult.FromPaths(entries.Select(Function(x) x.FullPath))
        End Function

        Private Function BuildTargetsResult() As DRAVOLIOFilePickerResult
            Dim entries As List(Of FileSystemEntry) = GetAcceptedSelectedEntries()
            ' Explicit selection wins over the current folder, the same precedence CanAccept uses
            ' in this mode.
            If entries.Count > 0 Then
                Return DRAVOLIOFilePickerResult.FromPaths(entries.Select(Function(x) x.FullPath))
            End If

            If CanAcceptCurrentPath() Then
                Return DRAVOLIOFilePickerResult.FromPath(Me._browser.CurrentPath)
            End If

            Return DRAVOLIOFilePickerResult.Cancelled()
        End Function

        Private Function BuildSaveFileResult() As DRAVOLIOFilePickerResult
            ' Revalidates instead of trusting an earlier CanAccept read, because the name or path
            ' may have changed since.
            If Not CanAcceptSaveFile() Then
                Return DRAVOLIOFilePickerResult.Cancelled()
            End If

            Dim fileName As String = If(Me._saveFileName, String.Empty).Trim()

            ' The provider joins the folder and the trimmed name; for example, "C:\Out" with "
            ' report.csv " becomes the provider's combination of "C:\Out" and "report.csv".
            Return DRAVOLIOFilePickerResult.FromPath(
            Me._browser.Provider.CombinePath(Me._browser.CurrentPath, fileName))
        End Function

        #End Region

        #Region "Private selection helpers"

        ''' <summary>
        ''' Returns a new list of the selected entries that the picker policy can return, skipping
        ''' Nothing entries; the browser policy alone may allow entries that this filter then drops.
        ''' </summary>
        Private Function GetAcceptedSelectedEntries() As List(Of FileSystemEntry)
            Dim result As New List(Of FileSystemEntry)()

            If Me._browser Is Nothing Then
                Return result
            End If

            For Each entry As FileSystemEntry In Me._browser.SelectedItems
                If entry Is Nothing Then
                    Continue For
                End If

                If Me._pickerPolicy IsNot Nothing AndAlso
                   Me._pickerPolicy.CanReturn(entry) Then
                    result.Add(entry)
                End If
            Next

            Return result
        End Function

        Private Function CanAcceptSaveFile() As Boolean
            If Me._options.Mode <> DRAVOLIOFilePickerMode.SaveFile Then
                Return False
            End If

            If Me._browser Is Nothing Then
                Return False
            End If

            If Me._browser.Provider Is Nothing Then
                Return False
            End If

            ' A blank current path means the roots view, where there is no folder to save into.
            If String.IsNullOrWhiteSpace(Me._browser.CurrentPath) Then
                Return False
            End If

            Dim fileName As String = If(Me._saveFileName, String.Empty).Trim()

            If Not IsValidSaveFileName(fileName) Then
                Return False
            End If

            Return True
        End Function

        Private Shared Function IsValidSaveFileName(fileName As String) As Boolean
            ' Trims again because the function is Shared and may receive untrimmed input from any
            ' caller.
            Dim value As String = If(fileName, String.Empty).Trim()

            If value.Length = 0 Then
                Return False
            End If

            ' "." and ".." are rejected by exact match because they are directory references
            ' rather than file names.
            If String.Equals(value, ".", StringComparison.Ordinal) Then
                Return False
            End If

            If String.Equals(value, "..", StringComparison.Ordinal) Then
                Return False
            End If

            ' Uses the platform's invalid file-name character set; for example, "a?b" is rejected
            ' on Windows, while "report.txt" passes.
            If value.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Lets pick-targets mode accept the folder being viewed when nothing is selected, but only
        ''' if the picker policy enables that and the folder still exists on the provider.
        ''' </summary>
        Private Function CanAcceptCurrentPath() As Boolean
            If Me._pickerPolicy Is Nothing Then
                Return False
            End If

            If Not Me._pickerPolicy.AcceptCurrentPathWhenNoSelection Then
                Return False
            End If

            If Me._browser Is Nothing Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(Me._browser.CurrentPath) Then
                Return False
            End If

            If Me._browser.Provider Is Nothing Then
                Return False
            End If

            If Not Me._browser.Provider.DirectoryExists(Me._browser.CurrentPath) Then
                Return False
            End If

            Dim entry As New FileSystemEntry() With {
            .Name = Me._browser.CurrentPath,
            .FullPath = Me._browser.CurrentPath,
            .EntryType = InferCurrentPathEntryType(Me._browser.CurrentPath)
            }
            Return Me._pickerPolicy.CanReturn(entry)
        End Function

        ''' <summary>
        ''' Classifies a path as Drive only when, after trimming, it is exactly three characters
        ''' with a colon second and a slash or backslash last.
        ''' </summary>
        Private Shared Function InferCurrentPathEntryType(path As String) As FileSystemEntryType
            If String.IsNullOrWhiteSpace(path) Then
                Return FileSystemEntryType.Folder
            End If

            Dim trimmed As String = path.Trim()

            ' For example, "C:\" and "C:/" give Drive, while "C:" (two characters) and "C:\Data"
            ' give Folder; the first character is not checked.
            If trimmed.Length = 3 AndAlso trimmed(1) = ":"c Then
                If trimmed.EndsWith("\", StringComparison.Ordinal) OrElse
                   trimmed.EndsWith("/", StringComparison.Ordinal) Then
                    Return FileSystemEntryType.Drive
                End If
            End If

            Return FileSystemEntryType.Folder
        End Function

        #End Region

        #Region "Private policy wiring"

        ''' <summary>
        ''' Clones and normalizes on its own, so the result depends only on the options passed in,
        ''' not on whether the caller normalized them.
        ''' </summary>
        Private Shared Function CreateBrowserSelectionPolicy(options As DRAVOLIOFilePickerOptions) As DRAVOLIOFileBrowserSelectionPolicy
            Dim safe As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.SafeClone(options)
            safe.Normalize()

            Select Case safe.Mode
                Case DRAVOLIOFilePickerMode.OpenFile
                    Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(safe.AllowMultiSelect)

                Case DRAVOLIOFilePickerMode.SaveFile
                    ' Save mode allows selecting a single file only, because a selected file's
                    ' name feeds SaveFileName.
                    Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False)

                Case DRAVOLIOFilePickerMode.PickTargets
                    Dim targetKinds As DRAVOLIOFileSystemSelectionKinds = safe.TargetKinds
                    ' An enum compared with Nothing is compared with zero, so an empty TargetKinds
                    ' falls back to folders and drives.
                    If targetKinds = Nothing Then
                        targetKinds = DRAVOLIOFileSystemSelectionKinds.Folder Or
                                      DRAVOLIOFileSystemSelectionKinds.Drive
                    End If

                    ' Each Allow flag is true when its bit is set; for example, FileItem Or Folder
                    ' enables file and folder selection and leaves drives and special items off.
                    Return New DRAVOLIOFileBrowserSelectionPolicy() With {
                    .AllowMultiSelect = safe.AllowMultiSelect,
                    .AllowFileSelection = (targetKinds And DRAVOLIOFileSystemSelectionKinds.FileItem) = DRAVOLIOFileSystemSelectionKinds.FileItem,
                    .AllowFolderSelection = (targetKinds And DRAVOLIOFileSystemSelectionKinds.Folder) = DRAVOLIOFileSystemSelectionKinds.Folder,
                    .AllowDriveSelection = (targetKinds And DRAVOLIOFileSystemSelectionKinds.Drive) = DRAVOLIOFileSystemSelectionKinds.Drive,
                    .AllowSpecialSelection = (targetKinds And DRAVOLIOFileSystemSelectionKinds.Special) = DRAVOLIOFileSystemSelectionKinds.Special
                }
            End Select

            ' Modes not listed above fall back to single-file selection.
            Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False)
        End Function

        #End Region

        #Region "Private event wiring"

        Private Sub WireEvents()
            ' The flag keeps handlers from being attached twice, which would make every browser
            ' event raise StateChanged twice.
            If Me._eventsWired OrElse Me._browser Is Nothing Then
                Return
            End If

            AddHandler Me._browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
            AddHandler Me._browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
            AddHandler Me._browser.ItemActivated, AddressOf OnBrowserItemActivated

            Me._eventsWired = True
        End Sub

        Private Sub UnwireEvents()
            If Not Me._eventsWired OrElse Me._browser Is Nothing Then
                Return
            End If

            ' Each handler is removed in its own Try so that one failure cannot leave the other
            ' handlers attached.
            Try
                RemoveHandler Me._browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex, Nothing, NameOf(UnwireEvents), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Control\FilePickerController.vb", 558)
            End Try

            Try
                RemoveHandler Me._browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex, Nothing, NameOf(UnwireEvents), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Control\FilePickerController.vb", 564)
            End Try

            Try
                RemoveHandler Me._browser.ItemActivated, AddressOf OnBrowserItemActivated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex, Nothing, NameOf(UnwireEvents), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Control\FilePickerController.vb", 570)
            End Try

            ' Reset even if a removal failed, so Dispose never tries the removals a second time.
            Me._eventsWired = False
        End Sub

        ''' <summary>
        ''' Handles browser selection mutations and refreshes picker state.
        ''' </summary>
        Private Sub OnBrowserSelectionChanged(sender As Object, e As EventArgs)
            If Me._disposed Then
                Return
            End If

            ' Writes the field rather than the SaveFileName property, so a single StateChanged is
            ' raised below whether or not the name changed.
            If Me._options.Mode = DRAVOLIOFilePickerMode.SaveFile Then
                Dim selected As FileSystemEntry = Me._browser.SelectedItem
                ' Selecting a folder or drive keeps whatever name the user has typed.
                If selected IsNot Nothing AndAlso selected.IsFile Then
                    Me._saveFileName = selected.Name
                End If
            End If

            RaiseStateChanged()
        End Sub

        ''' <summary>
        ''' Handles browser path mutations and refreshes picker state.
        ''' </summary>
        Private Sub OnBrowserCurrentPathChanged(sender As Object, e As EventArgs)
            If Me._disposed Then
                Return
            End If

            RaiseStateChanged()
        End Sub

        ''' <summary>
        ''' Handles browser item activation and applies picker-level navigation and acceptance rules.
        ''' </summary>
        Private Sub OnBrowserItemActivated(sender As Object, e As FileSystemEntryEventArgs)
            ' Events arriving during or after Dispose, or without an entry, are ignored.
            If Me._disposed OrElse e Is Nothing OrElse e.Entry Is Nothing Then
                Return
            End If

            Dim entry As FileSystemEntry = e.Entry

            ' Picker-level navigation into folders or drives regardless of mode.
            If Me._pickerPolicy IsNot Nothing AndAlso
               Me._pickerPolicy.CanNavigateInto(entry) Then
                NavigateTo(entry.FullPath)
                Return
            End If

            Select Case Me._options.Mode
                Case DRAVOLIOFilePickerMode.OpenFile
                    ' Activation accepts just the activated file, bypassing AcceptSelection and
                    ' ignoring any wider multi-selection.
                    If entry.IsFile AndAlso
                       Me._pickerPolicy IsNot Nothing AndAlso
                       Me._pickerPolicy.CanReturn(entry) Then
                        Dim r As DRAVOLIOFilePickerResult = DRAVOLIOFilePickerResult.FromPath(entry.FullPath)
                        If r IsNot Nothing AndAlso r.Accepted Then
                            RaiseEvent Accepted(Me, New DRAVOLIOFilePickerResultEventArgs(r))
                        End If
                    End If

                Case DRAVOLIOFilePickerMode.SaveFile
                    ' In save mode, activating a file only fills in the name; saving still needs
                    ' an explicit AcceptSelection call.
                    If entry.IsFile Then
                        SaveFileName = entry.Name
                    End If

                Case DRAVOLIOFilePickerMode.PickTargets
                    ' Any returnable entry that was not navigated into above is accepted
                    ' immediately as a single-path result.
                    If Me._pickerPolicy IsNot Nothing AndAlso Me._pickerPolicy.CanReturn(entry) Then
                        Dim r As DRAVOLIOFilePickerResult = DRAVOLIOFilePickerResult.FromPath(entry.FullPath)
                        If r IsNot Nothing AndAlso r.Accepted Then
                            RaiseEvent Accepted(Me, New DRAVOLIOFilePickerResultEventArgs(r))
                        End If
                    End If
            End Select
        End Sub

        #End Region

        #Region "Private state notification"

        ''' <summary>
        ''' Raises the picker state change event.
        ''' </summary>
        Private Sub RaiseStateChanged()
            ' RaiseEvent runs the handlers synchronously and does nothing when there are none, so
            ' this is safe to call when no host has subscribed.
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        #End Region

        #Region "IDisposable Support"

        ''' <summary>
        ''' Guards the public actions only; the state properties stay readable after disposal.
        ''' </summary>
        Private Sub ThrowIfDisposed()
            If Me._disposed Then
                Throw New ObjectDisposedException(NameOf(FilePickerController))
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Me._disposed Then
                Return
            End If

            ' Set before teardown so browser events raised while unwiring or disposing hit the
            ' early return in the handlers.
            Me._disposed = True

            ' Handlers are detached before the browser is disposed so that no callbacks from the
            ' browser's own teardown reach this controller.
            UnwireEvents()

            Try
                If Me._browser IsNot Nothing Then
                    Me._browser.Dispose()
                End If
            Catch ex As Exception
                ' A failure while disposing the browser is swallowed so that Dispose completes
                ' without throwing.
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Control\FilePickerController.vb", 652)
            End Try
        End Sub

        #End Region

    End Class

#End Region

End Namespace
