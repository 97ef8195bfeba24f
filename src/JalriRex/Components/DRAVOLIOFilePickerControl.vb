' A self-drawn file picker panel that wraps a FilePickerController and its DRAVOLIOFileBrowser
' with a navigation bar, primary and cancel buttons, a footer label and, in save mode only, a
' file-name text box. Options are never edited in place: every option setter edits a snapshot,
' normalizes it and rebuilds the whole controller and browser, carrying over the current folder
' and the selected item's name when asked. Controller and browser events come back through private
' handlers that resync the buttons, navigation bar and file-name box before re-raising them as
' this control's own events. Child bounds are computed only during Render, from the panel shell's
' content rectangle, by converting pixel rectangles to logical units with the current DPI. Dispose
' sets the disposed flag first, so every handler that fires during teardown returns early.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Threading
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.FileSystem
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.Values.Typography

Namespace JalriRex.Components

    ''' <summary>
    ''' The picker is built from two kinds of children. Permanent children (navigation bar, two
    ''' buttons, footer label) are registered once in the constructor. Replaceable children
    ''' (browser, file-name box) are swapped on every options rebuild. As an
    ''' IMASDefaultFocusProvider it sends default focus to the file-name box in save mode and
    ''' otherwise to the browser.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFilePickerControl
        Inherits ControlsBase
        Implements IMASDefaultFocusProvider

        ''' <summary>
        ''' Owns the options and the browser. RebuildWithOptions replaces it wholesale and
        ''' DestroyController sets it to Nothing, so every reader checks it for Nothing before use.
        ''' </summary>
        Private _controller As FilePickerController
        ''' <summary>
        ''' Taken from _controller.Browser and never created here. CreateController registers it as
        ''' a child and DestroyController unregisters it, so it always belongs to the current
        ''' controller.
        ''' </summary>
        Private _browser As DRAVOLIOFileBrowser
        Private ReadOnly _navigationBar As New DRAVOLIOFilePickerNavigationBar()
        Private ReadOnly _primaryButton As New DRAVOLIOButton()
        Private ReadOnly _cancelButton As New DRAVOLIOButton()
        ''' <summary>
        ''' Exists only while the controller is in save mode. Each rebuild disposes it and creates a
        ''' fresh one, so references to it must not be kept across option changes.
        ''' </summary>
        Private _fileNameBox As DRAVOLIOTextBox
        ''' <summary>
        ''' Set once at the start of Dispose and never cleared. Event handlers and posted fluent
        ''' callbacks check it so that nothing touches the children after teardown has begun.
        ''' </summary>
        Private _disposedLocal As Boolean
        ''' <summary>
        ''' Last sanitized DPI seen in Render. It starts at 1 so any scale-based math has a usable
        ''' value before the first paint.
        ''' </summary>
        Private _lastDpi As Single = 1.0F
        ''' <summary>
        ''' Recomputed by LayoutChildren on every render and set to Nothing when the shell reports
        ''' no content area; Render reassigns it before reading it.
        ''' </summary>
        Private _layout As New FilePickerLayoutInfo()
        Private ReadOnly _contentRenderer As New DRAVOLIOFilePickerContentRenderer()

        ''' <summary>
        ''' Resolved once for the type and shared by all instances.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFilePickerControl))

        ''' <summary>
        ''' Contract for the panel shell that frames the picker; it is passed to
        ''' DRAVOLIOPanelShellRenderer.Draw on every render.
        ''' </summary>
        Private Shared ReadOnly _shellContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPanelShellContract))

        ''' <summary>
        ''' Re-raised from the controller's Accepted event with this picker as sender; the args
        ''' carry the FilePickerResult produced by the controller.
        ''' </summary>
        Public Event Accepted As EventHandler(Of FilePickerResultEventArgs)
        Public Event Cancelled As EventHandler
        ''' <summary>
        ''' Raised after nearly every change: navigation, selection, item reloads, typed file names,
        ''' options rebuilds, accept and cancel.
        ''' </summary>
        Public Event StateChanged As EventHandler
        ''' <summary>
        ''' Raised only from the browser's path-change notification, after the navigation bar has
        ''' been resynced.
        ''' </summary>
        Public Event CurrentPathChanged As EventHandler
        Public Event SelectionChanged As EventHandler
        ''' <summary>
        ''' Forwarded from the browser's ItemsChanged, followed by StateChanged and a repaint.
        ''' </summary>
        Public Event ItemsChanged As EventHandler

        Private ReadOnly _footerLabel As New DRAVOLIOLabel()
        ''' <summary>
        ''' Shell result from the most recent Render. It is Nothing before the first paint and
        ''' whenever the shell had no content rectangle.
        ''' </summary>
        Private _lastShellResult As DRAVOLIOPanelShellResult

        ''' <summary>
        ''' Delegates to the options constructor with default FilePickerOptions.
        ''' </summary>
        Public Sub New()
            MyClass.New(New FilePickerOptions())
        End Sub

        ''' <summary>
        ''' Exposes the shell geometry from the last paint, so it can lag behind the current bounds
        ''' until the next Render.
        ''' </summary>
        Friend ReadOnly Property LastShellResult As DRAVOLIOPanelShellResult
            Get
                Return _lastShellResult
            End Get
        End Property

        ''' <summary>
        ''' Order matters here. The permanent children are configured and registered before
        ''' CreateController registers the browser and file-name box. The options pass through
        ''' SafeClone here and again inside CreateController.
        ''' </summary>
        Public Sub New(options As FilePickerOptions)
            ConfigureButtons()
            ConfigureNavigationBar()
            ConfigureFooterLabel()
            RegisterPermanentChildren()
            CreateController(FilePickerOptions.SafeClone(options))
        End Sub

        ' ══════════════════════════════════════════════════════════════════
        ' ── Footer label init ────────────────────────────────────────────
        ' ══════════════════════════════════════════════════════════════════

        Private Sub ConfigureFooterLabel()
            _footerLabel.Name = "FilePickerFooterLabel"
            _footerLabel.TextStyle = TextStyle.Body
            _footerLabel.TextRole = DRAVOLIOLabel.LabelTextRole.Muted
            _footerLabel.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Right
        End Sub

        ''' <summary>
        ''' Null becomes an empty string. An ordinal comparison skips work when the text is
        ''' unchanged, but a real change still replaces the controller through UpdateOptions,
        ''' keeping the current folder.
        ''' </summary>
        Public Property FooterText As String
            Get
                Return CurrentOptions.FooterText
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                If Not String.Equals(CurrentOptions.FooterText, normalized, StringComparison.Ordinal) Then
                    UpdateOptions(
                        Sub(o)
                            o.FooterText = normalized
                        End Sub,
                        fullRebuild:=False,
                        keepPath:=True
                    )
                End If
            End Set
        End Property

        ''' <summary>
        ''' Goes through GetOptionsSnapshot, which runs the live options through SafeClone. To
        ''' change options, use the setters or ApplyOptions; both rebuild the controller.
        ''' </summary>
        Public ReadOnly Property PickerOptions As FilePickerOptions
            Get
                Return GetOptionsSnapshot()
            End Get
        End Property

        ''' <summary>
        ''' Friend access to the current browser instance. It changes identity on every rebuild and
        ''' is Nothing after Dispose.
        ''' </summary>
        Friend ReadOnly Property Browser As DRAVOLIOFileBrowser
            Get
                Return _browser
            End Get
        End Property

        ''' <summary>
        ''' A mode change is a full rebuild. The file-name box is created or removed to match the
        ''' new mode, the buttons are rebuilt, and keepPath carries the current folder and selected
        ''' name into the new controller. Normalize runs inside the mutator and again in
        ''' UpdateOptions.
        ''' </summary>
        Public Property Mode As FilePickerMode
            Get
                Return CurrentOptions.Mode
            End Get
            Set(value As FilePickerMode)
                If CurrentOptions.Mode = value Then Return

                UpdateOptions(
                    Sub(o)
                        o.Mode = value
                        o.Normalize()
                    End Sub,
                    fullRebuild:=True,
                    keepPath:=True
                )
            End Set
        End Property

        Public Property Title As String
            Get
                Return CurrentOptions.Title
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                If String.Equals(CurrentOptions.Title, normalized, StringComparison.Ordinal) Then Return

                UpdateOptions(
                    Sub(o)
                        o.Title = normalized
                    End Sub,
                    fullRebuild:=False,
                    keepPath:=True
                )
            End Set
        End Property

        ''' <summary>
        ''' Setting does not write to the options. It navigates the live browser through NavigateTo,
        ''' so the getter keeps returning the InitialPath the options were built with, and the
        ''' setter throws ObjectDisposedException after Dispose.
        ''' </summary>
        Public Property InitialPath As String
            Get
                Return CurrentOptions.InitialPath
            End Get
            Set(value As String)
                NavigateTo(If(value, String.Empty))
            End Set
        End Property

        ''' <summary>
        ''' The setter writes to the controller's SaveFileName and to the text box rather than to
        ''' the options, so it takes effect without a rebuild. The getter still reads the FileName
        ''' stored in the options.
        ''' </summary>
        Public Property FileName As String
            Get
                Return CurrentOptions.FileName
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)

                If _controller IsNot Nothing Then
                    _controller.SaveFileName = normalized
                End If

                If _fileNameBox IsNot Nothing Then
                    ' The ordinal guard avoids assigning text that is already in the box.
                    If Not String.Equals(_fileNameBox.Text, normalized, StringComparison.Ordinal) Then
                        _fileNameBox.Text = normalized
                    End If
                End If

                RaiseStateChanged()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Multi-select changes go through a full rebuild with the current folder kept, the same as
        ''' mode changes.
        ''' </summary>
        Public Property AllowMultiSelect As Boolean
            Get
                Return CurrentOptions.AllowMultiSelect
            End Get
            Set(value As Boolean)
                If CurrentOptions.AllowMultiSelect = value Then Return

                UpdateOptions(
                    Sub(o)
                        o.AllowMultiSelect = value
                        o.Normalize()
                    End Sub,
                    fullRebuild:=True,
                    keepPath:=True
                )
            End Set
        End Property

        Public Property ShowHidden As Boolean
            Get
                Return CurrentOptions.ShowHidden
            End Get
            Set(value As Boolean)
                If CurrentOptions.ShowHidden = value Then Return

                ' The live browser gets the new flag first. UpdateOptions then stores it in the
                ' options and recreates the controller from them, keeping the current folder.
                If _browser IsNot Nothing Then
                    _browser.ShowHidden = value
                End If

                UpdateOptions(
                    Sub(o)
                        o.ShowHidden = value
                    End Sub,
                    fullRebuild:=False,
                    keepPath:=True
                )
            End Set
        End Property

        Public Property Filter As String
            Get
                Return CurrentOptions.Filter
            End Get
            Set(value As String)
                ' NormalizeFilter runs before the comparison, and the comparison ignores case. Two
                ' filters whose normalized forms differ only in letter case therefore count as
                ' equal and cause no rebuild.
                Dim normalized As String = FilePickerOptions.NormalizeFilter(value)
                If String.Equals(CurrentOptions.Filter, normalized, StringComparison.OrdinalIgnoreCase) Then Return

                If _browser IsNot Nothing Then
                    _browser.Filter = normalized
                End If

                UpdateOptions(
                    Sub(o)
                        o.Filter = normalized
                    End Sub,
                    fullRebuild:=False,
                    keepPath:=True
                )
            End Set
        End Property

        ''' <summary>
        ''' Only stored in the options; a change still recreates the controller, with the folder
        ''' kept.
        ''' </summary>
        Public Property ConfirmOverwrite As Boolean
            Get
                Return CurrentOptions.ConfirmOverwrite
            End Get
            Set(value As Boolean)
                If CurrentOptions.ConfirmOverwrite = value Then Return

                UpdateOptions(
                    Sub(o)
                        o.ConfirmOverwrite = value
                    End Sub,
                    fullRebuild:=False,
                    keepPath:=True
                )
            End Set
        End Property

        ''' <summary>
        ''' After the rebuild, BuildButtons sets the primary button caption from the new
        ''' controller's PrimaryButtonText.
        ''' </summary>
        Public Property PrimaryButtonTextOverride As String
            Get
                Return CurrentOptions.PrimaryButtonTextOverride
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                If String.Equals(CurrentOptions.PrimaryButtonTextOverride, normalized, StringComparison.Ordinal) Then Return

                UpdateOptions(
                    Sub(o)
                        o.PrimaryButtonTextOverride = normalized
                    End Sub,
                    fullRebuild:=False,
                    keepPath:=True
                )
            End Set
        End Property

        ''' <summary>
        ''' These read-only views fall back to neutral values when no controller or browser exists,
        ''' as after Dispose: an empty path, Nothing, -1 or False.
        ''' </summary>
        Public ReadOnly Property CurrentPath As String
            Get
                Return If(_controller Is Nothing, String.Empty, _controller.CurrentPath)
            End Get
        End Property

        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                Return If(_controller Is Nothing, Nothing, _controller.SelectedItem)
            End Get
        End Property

        ''' <summary>
        ''' Read from the browser rather than the controller; -1 when there is no browser.
        ''' </summary>
        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return If(_browser Is Nothing, -1, _browser.SelectedIndex)
            End Get
        End Property

        Public ReadOnly Property CanAccept As Boolean
            Get
                Return If(_controller Is Nothing, False, _controller.CanAccept)
            End Get
        End Property

        ''' <summary>
        ''' The three mode checks read the options, while PreferredFocusControl and the file-name
        ''' box logic ask the controller's IsSaveMode.
        ''' </summary>
        Public ReadOnly Property IsSaveMode As Boolean
            Get
                Return CurrentOptions.Mode = FilePickerMode.SaveFile
            End Get
        End Property

        Public ReadOnly Property IsOpenFileMode As Boolean
            Get
                Return CurrentOptions.Mode = FilePickerMode.OpenFile
            End Get
        End Property

        Public ReadOnly Property IsPickTargetsMode As Boolean
            Get
                Return CurrentOptions.Mode = FilePickerMode.PickTargets
            End Get
        End Property

        ''' <summary>
        ''' Prefers the file-name box in save mode, then the browser, and falls back to the picker
        ''' itself when neither exists, for example after Dispose.
        ''' </summary>
        Public ReadOnly Property PreferredFocusControl As ControlsBase _
            Implements IMASDefaultFocusProvider.PreferredFocusControl
            Get
                If _controller IsNot Nothing AndAlso _controller.IsSaveMode AndAlso _fileNameBox IsNot Nothing Then
                    Return _fileNameBox
                End If

                If _browser IsNot Nothing Then
                    Return _browser
                End If

                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Returns True once focus has been requested on the file-name box or the browser. It
        ''' returns False when neither exists, or when the focus call throws, because that exception
        ''' is swallowed.
        ''' </summary>
        Public Function FocusDefaultInput() As Boolean _
            Implements IMASDefaultFocusProvider.FocusDefaultInput

            Try
                If _controller IsNot Nothing AndAlso _controller.IsSaveMode AndAlso _fileNameBox IsNot Nothing Then
                    _fileNameBox.FocusText()
                    Return True
                End If

                If _browser IsNot Nothing Then
                    RequestFocus(_browser)
                    Return True
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Return False
        End Function

        ''' <summary>
        ''' A null argument throws. Unlike the property setters, this discards the current folder
        ''' and selection (keepPath False), so RebuildWithOptions skips its path-restore block
        ''' entirely and RestoreSelectionByName has no name to match.
        ''' </summary>
        Public Sub ApplyOptions(options As FilePickerOptions)
            If options Is Nothing Then
                Throw New ArgumentNullException(NameOf(options))
            End If

            RebuildWithOptions(FilePickerOptions.SafeClone(options), True, False)
        End Sub

        ''' <summary>
        ''' Copies the text typed in the box into the controller first, so an unsaved edit is part
        ''' of the result. With no controller, an empty FilePickerResult is returned. Throws after
        ''' Dispose.
        ''' </summary>
        Public Function AcceptSelection() As FilePickerResult
            ThrowIfDisposed()
            SyncControllerSaveFileNameFromTextBox()

            If _controller Is Nothing Then
                Return New FilePickerResult()
            End If

            Return _controller.AcceptSelection()
        End Function

        Public Sub CancelSelection()
            ThrowIfDisposed()
            If _controller IsNot Nothing Then
                _controller.CancelSelection()
            End If
        End Sub

        ''' <summary>
        ''' Each navigation command follows the same sequence: call the controller, refresh the
        ''' navigation bar's path and arrow states, raise StateChanged, then repaint. Each throws
        ''' after Dispose.
        ''' </summary>
        Public Sub LoadRoots()
            ThrowIfDisposed()
            If _controller IsNot Nothing Then
                _controller.LoadRoots()
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Depends on the browser instead of the controller and does nothing when no browser
        ''' exists.
        ''' </summary>
        Public Sub RefreshItems()
            ThrowIfDisposed()
            If _browser IsNot Nothing Then
                _browser.RefreshItems()
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        Public Sub NavigateUp()
            ThrowIfDisposed()
            If _controller IsNot Nothing Then
                _controller.NavigateUp()
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Null becomes an empty string before it reaches the controller.
        ''' </summary>
        Public Sub NavigateTo(path As String)
            ThrowIfDisposed()
            If _controller IsNot Nothing Then
                _controller.NavigateTo(If(path, String.Empty))
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Selection does not change the folder, so the navigation bar is not resynced here.
        ''' </summary>
        Public Sub SelectFirst()
            ThrowIfDisposed()
            If _controller IsNot Nothing Then
                _controller.SelectFirst()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' The controller updates SaveFileName, then the text box is brought into line with it so
        ''' the two stay equal.
        ''' </summary>
        Public Sub UseSelectedFileNameForSave()
            ThrowIfDisposed()
            If _controller IsNot Nothing Then
                _controller.UseSelectedFileNameForSave()
                SyncFileNameBoxFromController()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Builds open-file options titled "Open File". A null path becomes empty, and the filter
        ''' goes through NormalizeFilter, matching what the Filter setter stores.
        ''' </summary>
        Public Shared Function CreateOpenFile(initialPath As String, filter As String) As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                FilePickerOptions.OpenFile(
                    "Open File",
                    If(initialPath, String.Empty),
                    FilePickerOptions.NormalizeFilter(filter),
                    False,
                    False,
                    "",
                    ""
                )
            )
        End Function

        ''' <summary>
        ''' Save-file counterpart of CreateOpenFile; a null default file name becomes empty.
        ''' </summary>
        Public Shared Function CreateSaveFile(initialPath As String, filter As String, defaultFileName As String) As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                FilePickerOptions.SaveFile(
                    "Save File",
                    If(initialPath, String.Empty),
                    FilePickerOptions.NormalizeFilter(filter),
                    If(defaultFileName, String.Empty),
                    True,
                    False,
                    "",
                    ""
                )
            )
        End Function

        ''' <summary>
        ''' Targets mode selects folders and drives, combined as one flags value.
        ''' </summary>
        Public Shared Function CreateTargetsPicker(initialPath As String) As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                FilePickerOptions.TargetsPicker(
                    FileSystemSelectionKinds.Folder Or FileSystemSelectionKinds.Drive,
                    "Select Targets",
                    If(initialPath, String.Empty),
                    False,
                    False,
                    "",
                    False,
                    ""
                )
            )
        End Function

        ''' <summary>
        ''' Equivalent to New() with default FilePickerOptions; Default below is an alias for it.
        ''' </summary>
        Public Shared Function Create() As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl()
        End Function

        Public Shared Function [Default]() As DRAVOLIOFilePickerControl
            Return Create()
        End Function

        ''' <summary>
        ''' Same options as CreateOpenFile with an empty path and filter.
        ''' </summary>
        Public Shared Function OpenFile() As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                FilePickerOptions.OpenFile(
                    "Open File",
                    String.Empty,
                    String.Empty,
                    False,
                    False,
                    "",
                    ""
                )
            )
        End Function

        Public Shared Function SaveFile() As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                FilePickerOptions.SaveFile(
                    "Save File",
                    String.Empty,
                    String.Empty,
                    String.Empty,
                    True,
                    False,
                    "",
                    ""
                )
            )
        End Function

        Public Shared Function TargetsPicker() As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                FilePickerOptions.TargetsPicker(
                    FileSystemSelectionKinds.Folder Or FileSystemSelectionKinds.Drive,
                    "Select Targets",
                    String.Empty,
                    False,
                    False,
                    "",
                    False,
                    ""
                )
            )
        End Function

        ''' <summary>
        ''' SetBounds and the With* bounds helpers only set BoundsLogical and return Me for
        ''' chaining. Child layout is not touched here; it happens in the next Render.
        ''' </summary>
        Public Function SetBounds(bounds As SKRect) As DRAVOLIOFilePickerControl
            BoundsLogical = bounds
            Return Me
        End Function

        Public Function WithBounds(bounds As SKRect) As DRAVOLIOFilePickerControl
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Negative sizes clamp to zero: WithBounds(10, 20, -5, 30) yields left 10, top 20, right
        ''' 10, bottom 50.
        ''' </summary>
        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOFilePickerControl
            BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
            Return Me
        End Function

        ''' <summary>
        ''' Moves the top-left corner and keeps the current width and height.
        ''' </summary>
        Public Function WithLocation(x As Single, y As Single) As DRAVOLIOFilePickerControl
            Dim currentBounds As SKRect = BoundsLogical
            BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, currentBounds.Width), y + Math.Max(0.0F, currentBounds.Height))
            Return Me
        End Function

        ''' <summary>
        ''' Keeps the current top-left corner and replaces the size, clamping negative values to
        ''' zero.
        ''' </summary>
        Public Function WithSize(width As Single, height As Single) As DRAVOLIOFilePickerControl
            Dim currentBounds As SKRect = BoundsLogical
            BoundsLogical = New SKRect(currentBounds.Left, currentBounds.Top, currentBounds.Left + Math.Max(0.0F, width), currentBounds.Top + Math.Max(0.0F, height))
            Return Me
        End Function

        ''' <summary>
        ''' The mode helpers go through the Mode setter, so each real change rebuilds the controller
        ''' and keeps the current folder.
        ''' </summary>
        Public Function WithOpenFileMode() As DRAVOLIOFilePickerControl
            Mode = FilePickerMode.OpenFile
            Return Me
        End Function

        Public Function WithSaveFileMode() As DRAVOLIOFilePickerControl
            Mode = FilePickerMode.SaveFile
            Return Me
        End Function

        Public Function WithTargetsPickerMode() As DRAVOLIOFilePickerControl
            Mode = FilePickerMode.PickTargets
            Return Me
        End Function

        Public Function WithTitle(text As String) As DRAVOLIOFilePickerControl
            Title = If(text, String.Empty)
            Return Me
        End Function

        ''' <summary>
        ''' Navigates instead of storing, because it goes through the InitialPath setter.
        ''' </summary>
        Public Function WithInitialPath(path As String) As DRAVOLIOFilePickerControl
            InitialPath = If(path, String.Empty)
            Return Me
        End Function

        ''' <summary>
        ''' Goes through the FileName setter, so it updates the controller and the box without a
        ''' rebuild.
        ''' </summary>
        Public Function WithFileName(name As String) As DRAVOLIOFilePickerControl
            FileName = If(name, String.Empty)
            Return Me
        End Function

        Public Function WithFilter(filterText As String) As DRAVOLIOFilePickerControl
            Filter = If(filterText, String.Empty)
            Return Me
        End Function

        Public Function WithFooterText(text As String) As DRAVOLIOFilePickerControl
            FooterText = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithPrimaryButtonText(text As String) As DRAVOLIOFilePickerControl
            PrimaryButtonTextOverride = If(text, String.Empty)
            Return Me
        End Function

        ''' <summary>
        ''' Goes through AllowMultiSelect, so a real change is a full rebuild.
        ''' </summary>
        Public Function WithMultiSelect(Optional enabled As Boolean = True) As DRAVOLIOFilePickerControl
            AllowMultiSelect = enabled
            Return Me
        End Function

        Public Function WithSingleSelect() As DRAVOLIOFilePickerControl
            AllowMultiSelect = False
            Return Me
        End Function

        ''' <summary>
        ''' Goes through ShowHidden, which updates the browser and then rebuilds the controller from
        ''' the new options.
        ''' </summary>
        Public Function WithHiddenFiles(Optional visible As Boolean = True) As DRAVOLIOFilePickerControl
            ShowHidden = visible
            Return Me
        End Function

        Public Function WithoutHiddenFiles() As DRAVOLIOFilePickerControl
            ShowHidden = False
            Return Me
        End Function

        Public Function WithOverwriteConfirmation(Optional enabled As Boolean = True) As DRAVOLIOFilePickerControl
            ConfirmOverwrite = enabled
            Return Me
        End Function

        Public Function NavigateToFolder(path As String) As DRAVOLIOFilePickerControl
            NavigateTo(If(path, String.Empty))
            Return Me
        End Function

        Public Function RefreshPicker() As DRAVOLIOFilePickerControl
            RefreshItems()
            Return Me
        End Function

        Public Function LoadRootFolders() As DRAVOLIOFilePickerControl
            LoadRoots()
            Return Me
        End Function

        Public Function SelectFirstItem() As DRAVOLIOFilePickerControl
            SelectFirst()
            Return Me
        End Function

        Public Function UseSelectedNameForSave() As DRAVOLIOFilePickerControl
            UseSelectedFileNameForSave()
            Return Me
        End Function

        ''' <summary>
        ''' The Boolean from FocusDefaultInput is dropped so that the call can be chained.
        ''' </summary>
        Public Function FocusDefault() As DRAVOLIOFilePickerControl
            FocusDefaultInput()
            Return Me
        End Function

        ''' <summary>
        ''' The subscribed delegate is this wrapper lambda, not handler, so RemoveHandler with the
        ''' original handler will not detach it. The call is routed through PostFluentCallback, and
        ''' the disposed check runs when the callback executes, so a picker disposed in between
        ''' skips the handler. The sender passed on is always this picker.
        ''' </summary>
        Public Function OnAccepted(handler As EventHandler(Of FilePickerResultEventArgs)) As DRAVOLIOFilePickerControl
            If handler Is Nothing Then
                Return Me
            End If

            AddHandler Accepted,
                Sub(sender, e)
                    PostFluentCallback(
                        Sub()
                            If Not _disposedLocal Then
                                handler.Invoke(Me, e)
                            End If
                        End Sub
                    )
                End Sub

            Return Me
        End Function

        ''' <summary>
        ''' Same posting and late disposed check as the handler form of OnAccepted; the handler
        ''' always receives EventArgs.Empty.
        ''' </summary>
        Public Function OnCancelled(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler Is Nothing Then
                Return Me
            End If

            AddHandler Cancelled,
                Sub(sender, e)
                    PostFluentCallback(
                        Sub()
                            If Not _disposedLocal Then
                                handler.Invoke(Me, EventArgs.Empty)
                            End If
                        End Sub
                    )
                End Sub

            Return Me
        End Function

        ''' <summary>
        ''' Unlike the OnAccepted and OnCancelled overloads, these attach handler directly. It runs
        ''' synchronously inside the raise and can be removed with RemoveHandler.
        ''' </summary>
        Public Function OnStateChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler StateChanged, handler
            End If

            Return Me
        End Function

        Public Function OnCurrentPathChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler CurrentPathChanged, handler
            End If

            Return Me
        End Function

        Public Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler SelectionChanged, handler
            End If

            Return Me
        End Function

        Public Function OnItemsChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler ItemsChanged, handler
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Reads e.Result while the event is being raised and captures it, so the posted action
        ''' receives that result even if it runs later. Event args of Nothing are ignored.
        ''' </summary>
        Public Function OnAccepted(action As Action(Of DRAVOLIOFilePickerControl, FilePickerResult)) As DRAVOLIOFilePickerControl
            If action Is Nothing Then
                Return Me
            End If

            AddHandler Accepted,
                Sub(sender, e)
                    If e IsNot Nothing Then
                        Dim result As FilePickerResult = e.Result
                        PostFluentCallback(
                            Sub()
                                If Not _disposedLocal Then
                                    action.Invoke(Me, result)
                                End If
                            End Sub
                        )
                    End If
                End Sub

            Return Me
        End Function

        ''' <summary>
        ''' Posted like the other OnCancelled overload; the disposed check runs when the action
        ''' executes.
        ''' </summary>
        Public Function OnCancelled(action As Action(Of DRAVOLIOFilePickerControl)) As DRAVOLIOFilePickerControl
            If action Is Nothing Then
                Return Me
            End If

            AddHandler Cancelled,
                Sub(sender, e)
                    PostFluentCallback(
                        Sub()
                            If Not _disposedLocal Then
                                action.Invoke(Me)
                            End If
                        End Sub
                    )
                End Sub

            Return Me
        End Function

        ''' <summary>
        ''' Not posted: the action runs synchronously during the raise and reads CurrentPath at that
        ''' moment.
        ''' </summary>
        Public Function OnCurrentPathChanged(action As Action(Of DRAVOLIOFilePickerControl, String)) As DRAVOLIOFilePickerControl
            If action Is Nothing Then
                Return Me
            End If

            AddHandler CurrentPathChanged,
                Sub(sender, e)
                    action.Invoke(Me, Me.CurrentPath)
                End Sub

            Return Me
        End Function

        ''' <summary>
        ''' Friend, like SelectedItem, which supplies the entry passed to the action at raise time.
        ''' </summary>
        Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOFilePickerControl, FileSystemEntry)) As DRAVOLIOFilePickerControl
            If action Is Nothing Then
                Return Me
            End If

            AddHandler SelectionChanged,
                Sub(sender, e)
                    action.Invoke(Me, Me.SelectedItem)
                End Sub

            Return Me
        End Function

        ''' <summary>
        ''' Attaching only requests a repaint; children are laid out during the next Render.
        ''' </summary>
        Protected Overrides Sub OnAttached()
            SafeInvalidate()
        End Sub

        Protected Overrides Sub OnDetached()
        End Sub

        ''' <summary>
        ''' The navigation bar and StateChanged are refreshed only when the controller reports that
        ''' a step back actually happened.
        ''' </summary>
        Public Sub GoBack()
            ThrowIfDisposed()
            If _controller IsNot Nothing AndAlso _controller.GoBack() Then
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Mirrors GoBack: nothing is resynced unless the controller reports a forward step.
        ''' </summary>
        Public Sub GoForward()
            ThrowIfDisposed()
            If _controller IsNot Nothing AndAlso _controller.GoForward() Then
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub


        ''' <summary>
        ''' Render handles both painting and layout. The panel shell is drawn first, LayoutChildren
        ''' splits its content rectangle into child bounds, and only then are the footer region and
        ''' save label drawn. Children therefore get no bounds until the first render that produces
        ''' a content area.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas,
                                      ctx As ThemeContext,
                                      pixelBounds As SKRect)

            If _disposedLocal OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds of one pixel or less in either direction are treated as nothing to draw.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _lastDpi = PixelSnap.SafeDpi(ctx.Dpi)

            ' The header text falls back to "File Picker" when no controller exists.
            Dim dialogTitle As String =
                If(_controller IsNot Nothing, _controller.DialogTitle, "File Picker")

            Dim shellSpec As DRAVOLIOPanelShellSpec =
                DRAVOLIOPanelShellSpec.Create(pixelBounds) _
                    .WithDensity(DRAVOLIOPanelShellDensity.Normal) _
                    .WithHeader(
                        dialogTitle,
                        "",
                        Icons.DRAVOLIOIconKind.Folder,
                        True,
                        False,
                        DRAVOLIOPanelShellHeaderSize.Compact) _
                    .WithPadding(10.0F, 10.0F, 10.0F, 10.0F) _
                    .WithStrengths(
                        DRAVOLIOPanelShellStrength.Level5,
                        DRAVOLIOPanelShellStrength.Level5) _
                    .WithSurfaceMaterialKey("theme.frame") _
                    .Build()

            Dim shellResult As DRAVOLIOPanelShellResult =
                DRAVOLIOPanelShellRenderer.Draw(
                    canvas,
                    ctx,
                    _lastDpi,
                    shellSpec,
                    _shellContract)

            ' Kept for LastShellResult; it is reset to Nothing below when the shell leaves no
            ' content area.
            _lastShellResult = shellResult

            ' With no content area, the layout is dropped and the children keep whatever bounds
            ' they were last given.
            If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
                _lastShellResult = Nothing
                _layout = Nothing
                Return
            End If

            ' LayoutChildren replaces _layout before the ContentRect check below reads it.
            LayoutChildren(shellResult.ContentRectPx, _lastDpi)

            If _layout.ContentRect.IsEmpty Then
                Return
            End If

            ' The content renderer draws these after layout, with the same layout and DPI the
            ' children received.
            _contentRenderer.DrawFooterRegion(canvas, ctx, _layout, _lastDpi)
            _contentRenderer.DrawSaveFileNameLabel(canvas, ctx, _layout, Me.IsSaveMode, _lastDpi)
        End Sub

        ''' <summary>
        ''' The whole control rectangle counts as a hit, including areas not covered by children.
        ''' </summary>
        Protected Overrides Function HitTest(ctx As ThemeContext,
                                             ptPx As SKPoint) As Boolean

            Return GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' The picker itself never takes keyboard focus; focus goes to the browser or file-name box
        ''' through the IMASDefaultFocusProvider members.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' When no controller exists, each call returns a new default options object, so changes
        ''' made to it are lost.
        ''' </summary>
        Private ReadOnly Property CurrentOptions As FilePickerOptions
            Get
                If _controller Is Nothing OrElse _controller.Options Is Nothing Then
                    Return New FilePickerOptions()
                End If

                Return _controller.Options
            End Get
        End Property

        Private Function GetOptionsSnapshot() As FilePickerOptions
            Return FilePickerOptions.SafeClone(CurrentOptions)
        End Function

        ''' <summary>
        ''' All option setters funnel through here. The live options are snapshotted, the mutator
        ''' edits the snapshot, Normalize runs, and the controller is rebuilt from it. Each call
        ''' replaces the controller and browser whatever fullRebuild says; that flag only adds a
        ''' second BuildButtons pass after the path has been restored.
        ''' </summary>
        Private Sub UpdateOptions(
                                 mutator As Action(Of FilePickerOptions),
                                 fullRebuild As Boolean,
                                 keepPath As Boolean)

            If mutator Is Nothing Then Return

            Dim candidate As FilePickerOptions = GetOptionsSnapshot()
            mutator(candidate)
            candidate.Normalize()
            RebuildWithOptions(candidate, fullRebuild, keepPath)
        End Sub

        ''' <summary>
        ''' Requires the permanent children to exist already. The order is: controller and browser,
        ''' then the file-name box, then the buttons from the new controller, then WireEvents. That
        ''' way the box exists when its TextChanged is wired, and its initial text is set while this
        ''' class's handler is not yet attached.
        ''' </summary>
        Private Sub CreateController(options As FilePickerOptions)

            _controller = New FilePickerController(FilePickerOptions.SafeClone(options))
            _browser = _controller.Browser

            If _browser IsNot Nothing Then
                _browser.Name = "FilePickerBrowser"
                RegisterChild(_browser)
            End If

            CreateOrDestroyFileNameBox()
            BuildButtons()
            WireEvents()
            SyncNavigationBarState()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Example with keepPath: in folder X with Report.txt selected, toggling ShowHidden
        ''' captures X and Report.txt and recreates the controller. It then sets the new browser's
        ''' CurrentPath to X and reselects the first entry named report.txt, ignoring case. If the
        ''' old path was blank it tries options.InitialPath, and if that is blank too it loads the
        ''' roots.
        ''' </summary>
        Private Sub RebuildWithOptions(
                                              options As FilePickerOptions,
                                              fullRebuild As Boolean,
                                              keepPath As Boolean)

            ' Ignored after Dispose, so no new controller is created on a torn-down control.
            If _disposedLocal Then Return

            Dim oldPath As String = String.Empty
            Dim oldSelectionName As String = String.Empty

            ' The path and selection name must be read before DestroyController sets the
            ' controller to Nothing.
            If keepPath AndAlso _controller IsNot Nothing Then
                oldPath = _controller.CurrentPath

                If _controller.SelectedItem IsNot Nothing Then
                    oldSelectionName = _controller.SelectedItem.Name
                End If
            End If

            DestroyController()
            CreateController(options)

            If keepPath AndAlso _browser IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(oldPath) Then
                    _browser.CurrentPath = oldPath
                ElseIf Not String.IsNullOrWhiteSpace(options.InitialPath) Then
                    _browser.CurrentPath = options.InitialPath
                Else
                    _browser.LoadRoots()
                End If
            End If

            ' CreateController has already called BuildButtons; this second call runs after the
            ' folder has been restored.
            If fullRebuild Then
                BuildButtons()
            End If

            ' Runs after the path restore, so the box shows the new controller's SaveFileName.
            SyncFileNameBoxFromController()
            RestoreSelectionByName(oldSelectionName)
            SyncNavigationBarState()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Selects the first item whose name matches, ignoring case under the current culture, and
        ''' scrolls it into view. Null items are skipped, and nothing changes when the name is blank
        ''' or no item matches.
        ''' </summary>
        Private Sub RestoreSelectionByName(name As String)
            If String.IsNullOrWhiteSpace(name) OrElse _browser Is Nothing Then
                Return
            End If

            For index As Integer = 0 To _browser.Items.Count - 1
                Dim item As FileSystemEntry = _browser.Items(index)
                If item Is Nothing Then
                    Continue For
                End If

                If String.Equals(item.Name, name, StringComparison.CurrentCultureIgnoreCase) Then
                    _browser.SelectIndex(index)
                    _browser.EnsureVisible(index)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Handlers are removed first, so events raised while the controller is disposed no longer
        ''' reach this control. The browser is only unregistered here, while the controller is
        ''' disposed. Each step is wrapped so that one failure does not stop the rest, and both
        ''' fields end as Nothing.
        ''' </summary>
        Private Sub DestroyController()

            UnwireEvents()
            RemoveFileNameBox()

            If _browser IsNot Nothing Then
                Try
                    UnregisterChild(_browser)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            If _controller IsNot Nothing Then
                Try
                    _controller.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            _controller = Nothing
            _browser = Nothing
        End Sub

        ''' <summary>
        ''' Neither button is marked as the default button. The Click handlers are attached once
        ''' here and removed only in Dispose, because these buttons survive every rebuild.
        ''' </summary>
        Private Sub ConfigureButtons()
            _primaryButton.Name = "FilePickerPrimaryButton"
            _primaryButton.Personality = ButtonPersonality.DRAVOLIO
            _primaryButton.Intent = ButtonIntent.Default
            _primaryButton.IsDefaultButton = False

            _cancelButton.Name = "FilePickerCancelButton"
            _cancelButton.Personality = ButtonPersonality.DRAVOLIO
            _cancelButton.Intent = ButtonIntent.Default
            _cancelButton.IsDefaultButton = False

            AddHandler _primaryButton.Click, AddressOf OnPrimaryButtonClick
            AddHandler _cancelButton.Click, AddressOf OnCancelButtonClick
        End Sub

        Private Sub ConfigureNavigationBar()

            _navigationBar.Name = "FilePickerNavigationBar"

            AddHandler _navigationBar.UpRequested, AddressOf OnNavigationUpRequested
            AddHandler _navigationBar.RefreshRequested, AddressOf OnNavigationRefreshRequested
            AddHandler _navigationBar.BackRequested, AddressOf OnNavigationBackRequested
            AddHandler _navigationBar.ForwardRequested, AddressOf OnNavigationForwardRequested

            ' No controller exists yet, so this resets the bar to an empty path with up, back and
            ' forward disabled.
            SyncNavigationBarState()
        End Sub

        ''' <summary>
        ''' These four survive every rebuild. The browser and file-name box are registered
        ''' separately because they are replaced along with each controller.
        ''' </summary>
        Private Sub RegisterPermanentChildren()
            RegisterChild(_navigationBar)
            RegisterChild(_primaryButton)
            RegisterChild(_cancelButton)
            RegisterChild(_footerLabel)
        End Sub

        ''' <summary>
        ''' In save mode, creates the box on first need and loads it with the controller's
        ''' SaveFileName every time. Any other mode removes it.
        ''' </summary>
        Private Sub CreateOrDestroyFileNameBox()
            If _controller Is Nothing Then
                RemoveFileNameBox()
                Return
            End If

            If _controller.IsSaveMode Then
                If _fileNameBox Is Nothing Then
                    _fileNameBox = New DRAVOLIOTextBox() With {
                        .Name = "FilePickerFileNameTextBox",
                        .Placeholder = "File name"
                    }
                    RegisterChild(_fileNameBox)
                End If

                _fileNameBox.Text = _controller.SaveFileName
                _fileNameBox.Visible = True
            Else
                RemoveFileNameBox()
            End If
        End Sub

        ''' <summary>
        ''' Detaches, unregisters, disposes, then clears the field. Each step is guarded so that a
        ''' failure in one does not skip the others.
        ''' </summary>
        Private Sub RemoveFileNameBox()
            If _fileNameBox IsNot Nothing Then
                Try
                    RemoveHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    UnregisterChild(_fileNameBox)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    _fileNameBox.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                _fileNameBox = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Browser and file-name box events are wired only when a controller exists, matching how
        ''' the browser is obtained from it.
        ''' </summary>
        Private Sub WireEvents()

            If _controller IsNot Nothing Then
                AddHandler _controller.Accepted, AddressOf OnPickerAccepted
                AddHandler _controller.Cancelled, AddressOf OnPickerCancelled
                AddHandler _controller.StateChanged, AddressOf OnPickerStateChanged

                If _browser IsNot Nothing Then
                    AddHandler _browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
                    AddHandler _browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
                    AddHandler _browser.ItemsChanged, AddressOf OnBrowserItemsChanged
                End If

                If _fileNameBox IsNot Nothing Then
                    AddHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each RemoveHandler sits in its own Try, so one failure does not leave the remaining
        ''' handlers attached.
        ''' </summary>
        Private Sub UnwireEvents()

            If _controller IsNot Nothing Then
                Try
                    RemoveHandler _controller.Accepted, AddressOf OnPickerAccepted
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _controller.Cancelled, AddressOf OnPickerCancelled
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _controller.StateChanged, AddressOf OnPickerStateChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            If _browser IsNot Nothing Then
                Try
                    RemoveHandler _browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _browser.ItemsChanged, AddressOf OnBrowserItemsChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            If _fileNameBox IsNot Nothing Then
                Try
                    RemoveHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The primary button is enabled only while the controller reports that the selection can
        ''' be accepted; without a controller it reads "OK" and is disabled. Cancel is always
        ''' enabled. The footer label hides when its text is blank or whitespace and mirrors this
        ''' control's Enabled state.
        ''' </summary>
        Private Sub BuildButtons()
            _primaryButton.Text = If(_controller Is Nothing, "OK", _controller.PrimaryButtonText)
            _primaryButton.Enabled = If(_controller Is Nothing, False, _controller.CanAccept)

            _cancelButton.Text = "Cancel"
            _cancelButton.Enabled = True

            _footerLabel.Text = If(CurrentOptions.FooterText, String.Empty)
            _footerLabel.Visible = Not String.IsNullOrWhiteSpace(_footerLabel.Text)
            _footerLabel.Enabled = Enabled
        End Sub

        ''' <summary>
        ''' Up is allowed whenever the path is non-blank, so an empty path disables it. Refresh is
        ''' allowed in every case, even with no controller.
        ''' </summary>
        Private Sub SyncNavigationBarState()

            If _controller Is Nothing Then
                _navigationBar.PathText = String.Empty
                _navigationBar.CanGoUp = False
                _navigationBar.CanGoBack = False
                _navigationBar.CanGoForward = False
            Else
                Dim cp As String = _controller.CurrentPath
                _navigationBar.PathText = cp
                _navigationBar.CanGoUp = Not String.IsNullOrWhiteSpace(cp)
                _navigationBar.CanGoBack = _controller.CanGoBack
                _navigationBar.CanGoForward = _controller.CanGoForward
            End If
            _navigationBar.CanRefresh = True
        End Sub

        ''' <summary>
        ''' Copies only in save mode, so the box cannot overwrite SaveFileName in other modes.
        ''' </summary>
        Private Sub SyncControllerSaveFileNameFromTextBox()
            If _controller IsNot Nothing AndAlso _controller.IsSaveMode AndAlso _fileNameBox IsNot Nothing Then
                _controller.SaveFileName = _fileNameBox.Text
            End If
        End Sub

        ''' <summary>
        ''' Pulls the controller's SaveFileName into the box, skipping the assignment when the text
        ''' already matches ordinally.
        ''' </summary>
        Private Sub SyncFileNameBoxFromController()
            If _controller IsNot Nothing AndAlso _fileNameBox IsNot Nothing Then
                Dim name As String = _controller.SaveFileName
                If Not String.Equals(_fileNameBox.Text, name, StringComparison.Ordinal) Then
                    _fileNameBox.Text = name
                End If
            End If
        End Sub

        ''' <summary>
        ''' Calls the controller directly instead of the public AcceptSelection, so a click after
        ''' Dispose returns quietly rather than throwing. The returned result is not used here;
        ''' subscribers receive it through the Accepted event that OnPickerAccepted forwards.
        ''' </summary>
        Private Sub OnPrimaryButtonClick(sender As Object, e As EventArgs)
            If _disposedLocal OrElse _controller Is Nothing Then
                Return
            End If

            SyncControllerSaveFileNameFromTextBox()
            _controller.AcceptSelection()
        End Sub

        Private Sub OnCancelButtonClick(sender As Object, e As EventArgs)
            If _disposedLocal OrElse _controller Is Nothing Then
                Return
            End If

            _controller.CancelSelection()
        End Sub

        ''' <summary>
        ''' Navigation bar requests reuse the public commands, so they get the same bar sync,
        ''' StateChanged and repaint as direct calls.
        ''' </summary>
        Private Sub OnNavigationUpRequested(sender As Object, e As EventArgs)
            NavigateUp()
        End Sub

        Private Sub OnNavigationRefreshRequested(sender As Object, e As EventArgs)
            RefreshItems()
        End Sub

        Private Sub OnNavigationBackRequested(sender As Object, e As EventArgs)
            GoBack()
        End Sub

        Private Sub OnNavigationForwardRequested(sender As Object, e As EventArgs)
            GoForward()
        End Sub

        ''' <summary>
        ''' Forwards the controller's own event args with this picker as sender, then raises
        ''' StateChanged.
        ''' </summary>
        Private Sub OnPickerAccepted(sender As Object, e As FilePickerResultEventArgs)
            If _disposedLocal Then
                Return
            End If

            RaiseEvent Accepted(Me, e)
            RaiseStateChanged()
        End Sub

        Private Sub OnPickerCancelled(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            RaiseEvent Cancelled(Me, EventArgs.Empty)
            RaiseStateChanged()
        End Sub

        ''' <summary>
        ''' Full resync after any controller state change: file-name box, button captions and
        ''' enabled states, navigation bar, then StateChanged and a repaint.
        ''' </summary>
        Private Sub OnPickerStateChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            SyncFileNameBoxFromController()
            BuildButtons()
            SyncNavigationBarState()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' The bar is synced before CurrentPathChanged goes out, so it is already current when
        ''' subscribers run.
        ''' </summary>
        Private Sub OnBrowserCurrentPathChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            SyncNavigationBarState()
            RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' A new selection can change whether the controller accepts, so the box is resynced and
        ''' the buttons are rebuilt before SelectionChanged is raised.
        ''' </summary>
        Private Sub OnBrowserSelectionChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            SyncFileNameBoxFromController()
            BuildButtons()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Items changing does not move the folder, so the navigation bar is left alone.
        ''' </summary>
        Private Sub OnBrowserItemsChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Each text change pushes the box text into the controller and rebuilds the buttons, so
        ''' the primary button's enabled state follows the typed name.
        ''' </summary>
        Private Sub OnFileNameTextChanged(sender As Object, e As EventArgs)
            If _disposedLocal OrElse _controller Is Nothing OrElse _fileNameBox Is Nothing Then
                Return
            End If

            _controller.SaveFileName = _fileNameBox.Text
            BuildButtons()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        Private Sub RaiseStateChanged()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The layout builder works in pixels, with the save-mode flag passed in. Each resulting
        ''' rectangle is converted to logical units for its child.
        ''' </summary>
        Private Sub LayoutChildren(boundsPx As SKRect, dpi As Single)

            Dim safeDpi = PixelSnap.SafeDpi(dpi)

            _layout = DRAVOLIOFilePickerLayoutBuilder.Build(boundsPx, safeDpi, Me.IsSaveMode)

            SetControlLogicalBounds(_navigationBar, _layout.NavigationBarRect, safeDpi)

            If _browser IsNot Nothing Then
                SetControlLogicalBounds(_browser, _layout.BrowserRect, safeDpi)
            End If

            LayoutFooterButtons(_layout.ButtonsBarRect, safeDpi)
            SetControlLogicalBounds(_footerLabel, _layout.FooterLabelRect, safeDpi)

            If _fileNameBox IsNot Nothing Then
                ' The box is hidden whenever the options are not in save mode, even if the
                ' instance still exists.
                _fileNameBox.Visible = Me.IsSaveMode
                SetControlLogicalBounds(_fileNameBox, _layout.FileNameBoxRect, safeDpi)
            End If
        End Sub

        ''' <summary>
        ''' Buttons are left-aligned from an inset edge and centered vertically. At DPI 1 the inset
        ''' is 18, the spacing 10, and the preferred size 118 by 42. A 300 px wide area leaves 264,
        ''' and 2*118+10 = 246 fits, so both buttons are 118 wide. A 200 px area leaves 164, so each
        ''' becomes (164-10)/2 = 77. All four sizes scale with DPI.
        ''' </summary>
        Private Sub LayoutFooterButtons(buttonsAreaPx As SKRect, dpi As Single)

            Dim safeDpi = PixelSnap.SafeDpi(dpi)

            Dim edgeInset As Single = 18.0F * safeDpi
            Dim buttonSpacing As Single = 10.0F * safeDpi
            Dim preferredHeight As Single = 42.0F * safeDpi
            Dim preferredButtonWidth As Single = 118.0F * safeDpi

            Dim contentLeft As Single = buttonsAreaPx.Left + edgeInset
            Dim contentRight As Single = buttonsAreaPx.Right - edgeInset
            ' Floored at 1 so the width arithmetic below never works from a negative span.
            Dim availableWidth As Single = Math.Max(1.0F, contentRight - contentLeft)

            Dim buttonHeight As Single = preferredHeight
            ' Height shrinks to the area height when that is below the preferred 42 logical units.
            If buttonHeight > buttonsAreaPx.Height Then
                buttonHeight = buttonsAreaPx.Height
            End If

            Dim buttonWidth As Single = preferredButtonWidth
            ' Width shrinks only when two preferred buttons plus the gap would overflow. It never
            ' drops below 1 px, even when the available width is smaller than the gap.
            If buttonWidth * 2.0F + buttonSpacing > availableWidth Then
                buttonWidth = (availableWidth - buttonSpacing) / 2.0F
                If buttonWidth < 1.0F Then
                    buttonWidth = 1.0F
                End If
            End If

            Dim firstLeft As Single = contentLeft
            ' Top edge is chosen so that the button's vertical center lands on the area's MidY.
            Dim centerTop As Single = buttonsAreaPx.MidY - (buttonHeight / 2.0F)

            Dim primaryRect As New SKRect(
                        firstLeft,
                        centerTop,
                        firstLeft + buttonWidth,
                        centerTop + buttonHeight
                    )

            ' Cancel sits to the right of the primary button, one spacing away.
            Dim cancelRect As New SKRect(
                        primaryRect.Right + buttonSpacing,
                        centerTop,
                        primaryRect.Right + buttonSpacing + buttonWidth,
                        centerTop + buttonHeight
                    )

            SetControlLogicalBounds(_primaryButton, primaryRect, safeDpi)
            SetControlLogicalBounds(_cancelButton, cancelRect, safeDpi)
        End Sub

        ''' <summary>
        ''' Pixel rectangles are divided by DPI to get logical units: at DPI 2, (20, 40, 260, 124)
        ''' becomes (10, 20, 130, 62). Empty rectangles, or those with non-positive width or height,
        ''' become SKRect.Empty.
        ''' </summary>
        Private Shared Sub SetControlLogicalBounds(ctrl As ControlsBase,
                                                   rectPx As SKRect,
                                                   dpi As Single)

            If ctrl Is Nothing Then Return

            Dim safeDpi = PixelSnap.SafeDpi(dpi)

            If rectPx.IsEmpty OrElse rectPx.Width <= 0.0F OrElse rectPx.Height <= 0.0F Then
                ctrl.BoundsLogical = SKRect.Empty
            Else
                ctrl.BoundsLogical = New SKRect(
                    rectPx.Left / safeDpi,
                    rectPx.Top / safeDpi,
                    rectPx.Right / safeDpi,
                    rectPx.Bottom / safeDpi
                )
            End If


        End Sub

        ''' <summary>
        ''' Only the public commands call this; property getters and setters do not.
        ''' </summary>
        Private Sub ThrowIfDisposed()
            If _disposedLocal Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOFilePickerControl))
            End If
        End Sub

        ''' <summary>
        ''' Repaint requests are best-effort; any exception from InvalidateVisual is swallowed.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try
                InvalidateVisual()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reads SynchronizationContext.Current at the moment the event is raised. When one exists,
        ''' the action is queued with Post and runs after the raise returns; otherwise it runs
        ''' inline. Exceptions from the action are swallowed on both paths, so a failing subscriber
        ''' never reaches the code that raised the event.
        ''' </summary>
        Private Shared Sub PostFluentCallback(action As Action)
            If action Is Nothing Then
                Return
            End If

            Dim sc As SynchronizationContext = SynchronizationContext.Current

            If sc IsNot Nothing Then
                sc.Post(
                    Sub(state)
                        Try
                            action.Invoke()
                        Catch ex As Exception
                            DRAVOLIOExceptionSilencer.Swallow(ex)
                        End Try
                    End Sub,
                    Nothing
                )
                Return
            End If

            Try
                action.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The flag is set before anything is torn down, so handlers and posted callbacks that fire
        ''' during teardown return early. DestroyController removes the controller, browser and
        ''' file-name box first. Then the permanent children lose their handlers, registrations and
        ''' instances, and the content renderer goes last.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)

            If disposing AndAlso Not _disposedLocal Then
                _disposedLocal = True

                DestroyController()

                Try
                    RemoveHandler _primaryButton.Click, AddressOf OnPrimaryButtonClick
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _cancelButton.Click, AddressOf OnCancelButtonClick
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _navigationBar.UpRequested, AddressOf OnNavigationUpRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _navigationBar.RefreshRequested, AddressOf OnNavigationRefreshRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _navigationBar.BackRequested, AddressOf OnNavigationBackRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    RemoveHandler _navigationBar.ForwardRequested, AddressOf OnNavigationForwardRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    UnregisterChild(_navigationBar)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    UnregisterChild(_primaryButton)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    UnregisterChild(_cancelButton)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                Try
                    UnregisterChild(_footerLabel)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    _primaryButton.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    _cancelButton.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    _navigationBar.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                Try
                    _footerLabel.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                Try
                    _contentRenderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            ' The base Dispose runs on every call, including when disposing is False or the picker
            ' was already disposed.
            MyBase.Dispose(disposing)
        End Sub


    End Class

End Namespace
