' Drives a file-picker dialog by wrapping a DRAVOLIOFileBrowser, turning its selection and
' navigation into accept, cancel and state-change events for the dialog around it. The constructor
' fixes the options, derives two selection policies from them, opens the starting folder and only
' then subscribes to the browser's events. Browser selection, path and activation events flow into
' handlers that may update the save file name, navigate or raise Accepted. Navigation runs through
' NavigateToCore, which records back/forward history. After Dispose, the public operations throw
' and the handlers ignore late browser events.
Imports JalriRex.FileSystem

Namespace JalriRex.Components
    Friend NotInheritable Class FilePickerController : Implements IDisposable

        Private ReadOnly _Browser As DRAVOLIOFileBrowser
        ''' <summary>
        ''' Holds the clone, normalized in the constructor; every mode decision, title and button
        ''' label below reads from it.
        ''' </summary>
        Private ReadOnly _Options As FilePickerOptions
        ''' <summary>
        ''' Decides what may be returned as a result and what activation navigates into. It is
        ''' separate from the browser policy, which only limits what the user can select in the
        ''' list.
        ''' </summary>
        Private ReadOnly _PickerPolicy As FilePickerSelectionPolicy
        Private ReadOnly _BrowserSelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
        Private ReadOnly _History As New JalriRex.General.DRAVOLIONavigationHistory(Of String)(
            Function(path) path Is Nothing
        )

        ''' <summary>
        ''' Never Nothing: the setter and every direct assignment store a non-null string. It is
        ''' trimmed only when the save path is built.
        ''' </summary>
        Private _SaveFileName As String = String.Empty
        Private _Disposed As Boolean
        ''' <summary>
        ''' Guards WireEvents and UnwireEvents so that handlers are added once and removed only if
        ''' they were added.
        ''' </summary>
        Private _EventsWired As Boolean

        Friend Event Accepted As EventHandler(Of FilePickerResultEventArgs)
        Friend Event Cancelled As EventHandler
        Friend Event StateChanged As EventHandler

        Friend Sub New(options As FilePickerOptions)
            ' The options are cloned and normalized before anything is derived from them, so both
            ' policies and the browser settings see the same values.
            _Options = FilePickerOptions.SafeClone(options)
            _Options.Normalize()

            _PickerPolicy = FilePickerSelectionPolicy.CreateForOptions(_Options)
            _BrowserSelectionPolicy = CreateBrowserSelectionPolicy(_Options)

            _Browser = New DRAVOLIOFileBrowser() With {
                .SelectionPolicy = _BrowserSelectionPolicy,
                .ShowHidden = _Options.ShowHidden,
                .Filter = _Options.Filter
            }

            ' The file name from the options is seeded first. ApplyInitialPath may then replace it
            ' when InitialPath names an existing file.
            If _Options.Mode = FilePickerMode.SaveFile Then
                _SaveFileName = If(_Options.FileName, String.Empty)
            End If

            ' The initial folder is loaded before WireEvents, so the browser events raised while
            ' it loads do not reach the handlers. The single StateChanged after it reports the
            ' starting state.
            ApplyInitialPath()
            WireEvents()
            RaiseStateChanged()
        End Sub

        Friend ReadOnly Property Browser As DRAVOLIOFileBrowser
            Get
                Return _Browser
            End Get
        End Property

        Friend ReadOnly Property Options As FilePickerOptions
            Get
                Return _Options
            End Get
        End Property

        Friend ReadOnly Property SelectionPolicy As FilePickerSelectionPolicy
            Get
                Return _PickerPolicy
            End Get
        End Property

        Friend ReadOnly Property BrowserSelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
            Get
                Return _BrowserSelectionPolicy
            End Get
        End Property

        Friend ReadOnly Property CanGoBack As Boolean
            Get
                Return _History.CanGoBack
            End Get
        End Property

        Friend ReadOnly Property CanGoForward As Boolean
            Get
                Return _History.CanGoForward
            End Get
        End Property

        Friend Property SaveFileName As String
            Get
                Return _SaveFileName
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, and StateChanged fires only on an ordinal
                ' change, so assigning "a.txt" twice raises it once and "A.txt" after "a.txt"
                ' raises it again.
                Dim normalized = If(value, String.Empty)
                If String.Equals(_SaveFileName, normalized, StringComparison.Ordinal) Then Return

                _SaveFileName = normalized
                RaiseStateChanged()
            End Set
        End Property

        Friend ReadOnly Property DialogTitle As String
            Get
                ' A non-blank Title wins. Otherwise the mode picks a default, and OpenFile with
                ' AllowMultiSelect gives "Select Files".
                If Not String.IsNullOrWhiteSpace(_Options.Title) Then
                    Return _Options.Title
                End If

                Select Case _Options.Mode
                    Case FilePickerMode.OpenFile
                        Return If(_Options.AllowMultiSelect, "Select Files", "Select File")
                    Case FilePickerMode.SaveFile
                        Return "Save File"
                    Case FilePickerMode.PickTargets
                        Return "Select Targets"
                    Case Else
                        Return "File Picker"
                End Select
            End Get
        End Property

        Friend ReadOnly Property PrimaryButtonText As String
            Get
                ' A non-blank override wins. Otherwise OpenFile and PickTargets show "Select" and
                ' SaveFile shows "Save".
                If Not String.IsNullOrWhiteSpace(_Options.PrimaryButtonTextOverride) Then
                    Return _Options.PrimaryButtonTextOverride
                End If

                Select Case _Options.Mode
                    Case FilePickerMode.OpenFile
                        Return "Select"
                    Case FilePickerMode.SaveFile
                        Return "Save"
                    Case FilePickerMode.PickTargets
                        Return "Select"
                    Case Else
                        Return "OK"
                End Select
            End Get
        End Property

        Friend ReadOnly Property IsSaveMode As Boolean
            Get
                Return _Options.Mode = FilePickerMode.SaveFile
            End Get
        End Property

        Friend ReadOnly Property CurrentPath As String
            Get
                If _Browser Is Nothing Then Return String.Empty
                Return _Browser.CurrentPath
            End Get
        End Property

        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                If _Browser Is Nothing Then Return Nothing
                Return _Browser.SelectedItem
            End Get
        End Property

        Friend ReadOnly Property SelectedItems As List(Of FileSystemEntry)
            Get
                If _Browser Is Nothing Then Return New List(Of FileSystemEntry)()
                ' ToList returns a new list, so callers can change it without altering the
                ' browser's selection.
                Return _Browser.SelectedItems.ToList()
            End Get
        End Property

        Friend ReadOnly Property CanAccept As Boolean
            Get
                ' Uses the same checks that the matching Build*Result function uses, so an enabled
                ' primary button leads to an accepted result. Modes that are not listed cannot
                ' accept.
                Select Case _Options.Mode
                    Case FilePickerMode.OpenFile
                        Return GetAcceptedSelectedEntries().Count > 0

                    Case FilePickerMode.PickTargets
                        ' PickTargets can also accept with nothing selected, by falling back to
                        ' the current folder when the policy allows it.
                        Return GetAcceptedSelectedEntries().Count > 0 OrElse CanAcceptCurrentPath()

                    Case FilePickerMode.SaveFile
                        Return CanAcceptSaveFile()

                    Case Else
                        Return False
                End Select
            End Get
        End Property

        Friend Function AcceptSelection() As FilePickerResult
            ThrowIfDisposed()

            Dim result = BuildResult()
            ' Accepted is raised only for an accepted result. The result is returned in every
            ' case, so the caller can also see a cancelled one.
            If result IsNot Nothing AndAlso result.Accepted Then
                RaiseEvent Accepted(Me, New FilePickerResultEventArgs(result))
            End If

            Return result
        End Function

        Friend Sub CancelSelection()
            ThrowIfDisposed()
            RaiseEvent Cancelled(Me, EventArgs.Empty)
        End Sub

        Friend Sub NavigateTo(path As String)
            ThrowIfDisposed()
            ' A Nothing path becomes empty, which NavigateToCore treats as the roots view.
            NavigateToCore(If(path, String.Empty), recordCurrent:=True)
        End Sub

        Friend Sub LoadRoots()
            ThrowIfDisposed()
            NavigateToCore(String.Empty, recordCurrent:=True)
        End Sub

        Friend Function GoBack() As Boolean
            ThrowIfDisposed()

            Dim target As String = Nothing
            ' The current path is passed to the history, and the move is not recorded as a new
            ' navigation, so back/forward moves do not erase the forward entries.
            If Not _History.TryMoveBack(_Browser.CurrentPath, target) Then
                Return False
            End If

            NavigateToCore(If(target, String.Empty), recordCurrent:=False)
            Return True
        End Function

        Friend Function GoForward() As Boolean
            ThrowIfDisposed()

            Dim target As String = Nothing
            If Not _History.TryMoveForward(_Browser.CurrentPath, target) Then
                Return False
            End If

            NavigateToCore(If(target, String.Empty), recordCurrent:=False)
            Return True
        End Function

        Friend Sub NavigateUp()
            ThrowIfDisposed()

            ' Does nothing at the roots view, where the current path is blank.
            If _Browser Is Nothing OrElse _Browser.Provider Is Nothing Then Return
            If String.IsNullOrWhiteSpace(_Browser.CurrentPath) Then Return

            Dim parent = _Browser.Provider.GetParentPath(_Browser.CurrentPath)
            ' A blank parent from the provider means there is no higher folder, so the roots view
            ' is shown instead. Both branches record history.
            If String.IsNullOrWhiteSpace(parent) Then
                LoadRoots()
                Return
            End If

            NavigateTo(parent)
        End Sub

        Friend Sub RefreshItems()
            ThrowIfDisposed()

            If _Browser Is Nothing Then Return

            _Browser.RefreshItems()
            RaiseStateChanged()
        End Sub

        Friend Sub SelectFirst()
            ThrowIfDisposed()

            If _Browser Is Nothing Then Return

            ' Picks the first item that the browser policy allows, scrolls it into view and
            ' selects only it. With no items, or none selectable, the selection is cleared.
            If _Browser.Items.Count <= 0 Then
                _Browser.ClearSelection()
                Return
            End If

            For index As Integer = 0 To _Browser.Items.Count - 1
                Dim entry = _Browser.Items(index)
                If _BrowserSelectionPolicy IsNot Nothing AndAlso _BrowserSelectionPolicy.CanSelect(entry) Then
                    _Browser.SelectOnly(index)
                    _Browser.EnsureVisible(index)
                    Return
                End If
            Next

            _Browser.ClearSelection()
        End Sub

        Friend Sub UseSelectedFileNameForSave()
            ThrowIfDisposed()

            ' Only a selected file, and never a folder, supplies the name. It goes through the
            ' property, so StateChanged is raised if the name changes.
            If _Options.Mode <> FilePickerMode.SaveFile Then Return

            Dim selected = _Browser.SelectedItem
            If selected Is Nothing Then Return
            If Not selected.IsFile Then Return

            SaveFileName = selected.Name
        End Sub

        Private Sub ApplyInitialPath()
            ' Without a provider the path cannot be checked, so the roots view is the fallback.
            If _Browser Is Nothing OrElse _Browser.Provider Is Nothing Then
                _Browser?.LoadRoots()
                Return
            End If

            ' InitialPath is trimmed before use. A blank value goes straight to the roots view.
            Dim requested = If(_Options.InitialPath, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(requested) Then
                _Browser.LoadRoots()
                Return
            End If

            Dim provider = _Browser.Provider

            Try
                If provider.DirectoryExists(requested) Then
                    _Browser.CurrentPath = requested
                    Return
                End If

                ' An existing file opens its parent folder. In SaveFile mode it also sets the
                ' name: "C:\Data\report.txt" opens the parent returned by the provider and sets
                ' _SaveFileName to "report.txt", replacing Options.FileName. The name is written
                ' to the field directly, and the constructor raises StateChanged once afterwards.
                If provider.FileExists(requested) Then
                    Dim parent = provider.GetParentPath(requested)

                    If Not String.IsNullOrWhiteSpace(parent) AndAlso provider.DirectoryExists(parent) Then
                        _Browser.CurrentPath = parent

                        If _Options.Mode = FilePickerMode.SaveFile Then
                            _SaveFileName = IO.Path.GetFileName(requested)
                        End If

                        Return
                    End If
                End If
            Catch ex As Exception
                ' A provider error is reported and then treated like a missing path, which falls
                ' through to the roots view.
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ApplyInitialPath")
            End Try

            ' Reached when the path names neither a folder nor a file, when a file's parent is
            ' unusable, or after an error.
            _Browser.LoadRoots()
        End Sub

        Private Sub NavigateToCore(path As String, recordCurrent As Boolean)
            If _Browser Is Nothing Then Return

            Dim requested = If(path, String.Empty)
            Dim current = If(_Browser.CurrentPath, String.Empty)
            ' The comparison ignores case, so moving from "C:\Data" to "c:\data" changes nothing:
            ' no history entry is made and no StateChanged is raised.
            If String.Equals(current, requested, StringComparison.OrdinalIgnoreCase) Then Return

            If recordCurrent Then
                ' The folder being left is recorded before the browser moves. GoBack and GoForward
                ' pass False because the history already handled that move.
                _History.RecordNavigation(current)
            End If

            ' An empty path is the roots view, so it loads roots rather than setting CurrentPath
            ' to "".
            If String.IsNullOrWhiteSpace(requested) Then
                _Browser.LoadRoots()
            Else
                _Browser.CurrentPath = requested
            End If

            RaiseStateChanged()
        End Sub

        Private Function BuildResult() As FilePickerResult
            Select Case _Options.Mode
                ' Modes that are not listed produce a cancelled result, so AcceptSelection raises
                ' no event for them.
                Case FilePickerMode.OpenFile
                    Return BuildOpenFileResult()

                Case FilePickerMode.PickTargets
                    Return BuildTargetsResult()

                Case FilePickerMode.SaveFile
                    Return BuildSaveFileResult()

                Case Else
                    Return FilePickerResult.Cancelled()
            End Select
        End Function

        Private Function BuildOpenFileResult() As FilePickerResult
            Dim entries = GetAcceptedSelectedEntries()
            ' Paths come only from selected entries that the picker policy can return. An empty
            ' list is passed as it is, and FromPaths decides what that means.
            Return FilePickerResult.FromPaths(entries.Select(Function(x) x.FullPath))
        End Function

        Private Function BuildTargetsResult() As FilePickerResult
            Dim selected = GetAcceptedSelectedEntries()
            ' Selected entries take priority. The current folder is used only when nothing
            ' returnable is selected.
            If selected.Count > 0 Then
                Return FilePickerResult.FromPaths(selected.Select(Function(x) x.FullPath))
            End If

            If CanAcceptCurrentPath() Then
                Return FilePickerResult.FromPath(_Browser.CurrentPath)
            End If

            Return FilePickerResult.Cancelled()
        End Function

        Private Function BuildSaveFileResult() As FilePickerResult
            If Not CanAcceptSaveFile() Then
                Return FilePickerResult.Cancelled()
            End If

            ' The name is trimmed before it is combined: folder "C:\Out" with " a.txt " gives
            ' CombinePath("C:\Out", "a.txt"). Whether the file already exists is not checked.
            Dim fileName = If(_SaveFileName, String.Empty).Trim()
            Return FilePickerResult.FromPath(_Browser.Provider.CombinePath(_Browser.CurrentPath, fileName))
        End Function

        Private Function GetAcceptedSelectedEntries() As List(Of FileSystemEntry)
            Dim result As New List(Of FileSystemEntry)()
            If _Browser Is Nothing Then Return result

            For Each entry In _Browser.SelectedItems
                If entry Is Nothing Then Continue For
                ' Without a picker policy, nothing counts as returnable and the list stays empty.
                If _PickerPolicy IsNot Nothing AndAlso _PickerPolicy.CanReturn(entry) Then
                    result.Add(entry)
                End If
            Next

            Return result
        End Function

        Private Function CanAcceptSaveFile() As Boolean
            If _Options.Mode <> FilePickerMode.SaveFile Then Return False
            If _Browser Is Nothing Then Return False
            If _Browser.Provider Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(_Browser.CurrentPath) Then Return False
            ' A blank or whitespace-only name blocks saving, and so does the roots view, where the
            ' current path is blank.
            If String.IsNullOrWhiteSpace(_SaveFileName) Then Return False
            Return True
        End Function

        Private Function CanAcceptCurrentPath() As Boolean
            If _PickerPolicy Is Nothing Then Return False
            ' The current folder qualifies only when the policy allows that fallback and the
            ' provider confirms the folder exists.
            If Not _PickerPolicy.AcceptCurrentPathWhenNoSelection Then Return False
            If _Browser Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(_Browser.CurrentPath) Then Return False
            If _Browser.Provider Is Nothing Then Return False
            If Not _Browser.Provider.DirectoryExists(_Browser.CurrentPath) Then Return False

            Dim pseudoEntry As New FileSystemEntry() With {
                .Name = _Browser.CurrentPath,
                .FullPath = _Browser.CurrentPath,
                .EntryType = InferCurrentPathEntryType(_Browser.CurrentPath)
            }

            Return _PickerPolicy.CanReturn(pseudoEntry)
        End Function

        Private Shared Function InferCurrentPathEntryType(path As String) As FileSystemEntryType
            ' A blank path is treated as a folder. Surrounding spaces are trimmed first, so " C:\
            ' " counts as a drive.
            If String.IsNullOrWhiteSpace(path) Then Return FileSystemEntryType.Folder

            Dim value = path.Trim()

            ' Three characters, with ':' second and a trailing separator, mark a drive root: "C:\" or
            ' "D:/" gives Drive. "C:\Data", "C:\Data\" and "C:" give Folder.
            If value.Length = 3 AndAlso value(1) = ":"c Then
                If value.EndsWith("\", StringComparison.Ordinal) OrElse value.EndsWith("/", StringComparison.Ordinal) Then
                    Return FileSystemEntryType.Drive
                End If
            End If

            Return FileSystemEntryType.Folder
        End Function

        Private Shared Function CreateBrowserSelectionPolicy(options As FilePickerOptions) As DRAVOLIOFileBrowserSelectionPolicy
            ' Clones and normalizes its argument again, so this function does not depend on the
            ' caller having done that.
            Dim normalized = FilePickerOptions.SafeClone(options)
            normalized.Normalize()

            Select Case normalized.Mode
                Case FilePickerMode.OpenFile
                    ' OpenFile allows files only, with multi-select as the options say. SaveFile,
                    ' and modes that are not listed, allow a single file.
                    Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(normalized.AllowMultiSelect)

                Case FilePickerMode.SaveFile
                    Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False)

                Case FilePickerMode.PickTargets
                    Dim targetKinds As FileSystemSelectionKinds = normalized.TargetKinds
                    ' An empty TargetKinds falls back to folders and drives. Otherwise each flag
                    ' enables one kind: Folder Or FileItem allows files and folders, but not
                    ' drives or special entries.
                    If targetKinds = 0 Then
                        targetKinds = FileSystemSelectionKinds.Folder Or FileSystemSelectionKinds.Drive
                    End If

                    Return New DRAVOLIOFileBrowserSelectionPolicy() With {
                        .AllowMultiSelect = normalized.AllowMultiSelect,
                        .AllowFileSelection = (targetKinds And FileSystemSelectionKinds.FileItem) = FileSystemSelectionKinds.FileItem,
                        .AllowFolderSelection = (targetKinds And FileSystemSelectionKinds.Folder) = FileSystemSelectionKinds.Folder,
                        .AllowDriveSelection = (targetKinds And FileSystemSelectionKinds.Drive) = FileSystemSelectionKinds.Drive,
                        .AllowSpecialSelection = (targetKinds And FileSystemSelectionKinds.Special) = FileSystemSelectionKinds.Special
                    }

                Case Else
                    Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False)
            End Select
        End Function

        Private Sub WireEvents()
            If _EventsWired Then Return
            If _Browser Is Nothing Then Return

            ' These three events are the only way browser changes reach the controller.
            ' UnwireEvents must remove exactly these handlers.
            AddHandler _Browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
            AddHandler _Browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
            AddHandler _Browser.ItemActivated, AddressOf OnBrowserItemActivated

            _EventsWired = True
        End Sub

        Private Sub UnwireEvents()
            If Not _EventsWired Then Return
            If _Browser Is Nothing Then Return

            ' Each removal has its own Try, so one failure does not leave the later handlers
            ' attached.
            Try
                RemoveHandler _Browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "UnwireEvents")
            End Try

            Try
                RemoveHandler _Browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "UnwireEvents")
            End Try

            Try
                RemoveHandler _Browser.ItemActivated, AddressOf OnBrowserItemActivated
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "UnwireEvents")
            End Try

            _EventsWired = False
        End Sub

        Private Sub OnBrowserSelectionChanged(sender As Object, e As EventArgs)
            ' Events can still arrive while Dispose is running, because _Disposed is set before
            ' unwiring. This check drops them.
            If _Disposed Then Return

            ' In SaveFile mode, selecting a file copies its name. The field is set directly, so
            ' only the unconditional StateChanged below is raised and not a second one from the
            ' property.
            If _Options.Mode = FilePickerMode.SaveFile Then
                Dim selected = _Browser.SelectedItem
                If selected IsNot Nothing AndAlso selected.IsFile Then
                    _SaveFileName = selected.Name
                End If
            End If

            RaiseStateChanged()
        End Sub

        Private Sub OnBrowserCurrentPathChanged(sender As Object, e As EventArgs)
            If _Disposed Then Return
            RaiseStateChanged()
        End Sub

        Private Sub OnBrowserItemActivated(sender As Object, e As FileSystemEntryEventArgs)
            If _Disposed Then Return
            If e Is Nothing OrElse e.Entry Is Nothing Then Return

            Dim entry = e.Entry

            ' Navigation is checked first, so an entry the policy can enter is opened rather than
            ' returned, even in PickTargets mode.
            If _PickerPolicy IsNot Nothing AndAlso _PickerPolicy.CanNavigateInto(entry) Then
                NavigateTo(entry.FullPath)
                Return
            End If

            Select Case _Options.Mode
                Case FilePickerMode.OpenFile
                    ' Activating a returnable file accepts it alone, without waiting for
                    ' AcceptSelection and regardless of any other selected items.
                    If Not entry.IsFile Then Return
                    If _PickerPolicy Is Nothing Then Return
                    If Not _PickerPolicy.CanReturn(entry) Then Return

                    Dim result = FilePickerResult.FromPath(entry.FullPath)
                    If result Is Nothing OrElse Not result.Accepted Then Return

                    RaiseEvent Accepted(Me, New FilePickerResultEventArgs(result))
                    Return

                Case FilePickerMode.SaveFile
                    ' In SaveFile mode, activation only fills in the name. Saving still needs
                    ' AcceptSelection.
                    If entry.IsFile Then
                        SaveFileName = entry.Name
                    End If

                Case FilePickerMode.PickTargets
                    If _PickerPolicy Is Nothing Then Return
                    ' PickTargets accepts the activated entry by itself when the picker policy can
                    ' return it.
                    If Not _PickerPolicy.CanReturn(entry) Then Return

                    Dim result = FilePickerResult.FromPath(entry.FullPath)
                    If result IsNot Nothing AndAlso result.Accepted Then
                        RaiseEvent Accepted(Me, New FilePickerResultEventArgs(result))
                    End If
            End Select
        End Sub

        Private Sub RaiseStateChanged()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub ThrowIfDisposed()
            If _Disposed Then
                ' Public operations call this. Property getters do not, so they can still be read
                ' after Dispose.
                Throw New ObjectDisposedException("FilePickerController")
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Disposed Then Return

            ' The flag is set before unwiring and disposing the browser, so any event raised
            ' during teardown is ignored by the handlers.
            _Disposed = True
            UnwireEvents()

            Try
                ' The controller creates the browser and disposes it here. A failure while
                ' disposing it is reported and not rethrown.
                _Browser?.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Carries an accepted result to Accepted handlers.
    ''' </summary>
    Public NotInheritable Class FilePickerResultEventArgs : Inherits EventArgs

        Private _Result As FilePickerResult

        Public ReadOnly Property Result As FilePickerResult
            Get
                Return _Result
            End Get
        End Property

        Public Sub New(result As FilePickerResult)
            ' Nothing is rejected, so handlers can read Result without checking it for null.
            If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
            _Result = result
        End Sub

    End Class
End Namespace
