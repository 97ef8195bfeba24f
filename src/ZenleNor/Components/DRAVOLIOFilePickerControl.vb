' Hosts a complete file picker surface inside a panel-shell frame: a navigation bar, a file
' browser supplied by a FilePickerController, a file-name box in save mode, primary and cancel
' buttons and a footer label. Every option change starts from a snapshot of the controller's
' options, which is mutated, normalized and used to build a fresh controller and browser; the
' current folder and selected name carry over when asked. Controller and browser events are
' relayed as the picker's own events and trigger resyncs of the buttons, navigation bar and
' file-name box. Child bounds are computed during Render, once the shell frame reports its content
' rectangle, and converted from pixels to logical units. Context-menu commands act directly on the
' disk and clipboard through System.IO, the Visual Basic FileIO helpers and Explorer, then refresh
' the listing.
Option Strict On
Option Explicit On

Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO
Imports ZenleNor.FileSystem
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General
Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Visual File Picker control.
    ''' 
    ''' Architecture:
    '''   controller / state
    '''   + file browser component
    '''   + bottom buttons / footer actions
    '''   + navigation command bar
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFilePickerControl
        Inherits DRAVOLIOControlBase
        Implements IMASDefaultFocusProvider
        Implements IMASPanelShellHostedContent
        Implements IMASIntrinsicSizeContract
        Implements IMASFloatSurfaceSizeContract
        Implements IMASLayoutParticipant

#Region " Fields "

        ''' <summary>
        ''' Replaced as a whole by RebuildWithOptions on every option change, so no reference to it
        ''' should be held across a property set. Nothing while the constructor runs and after
        ''' disposal, which is why CurrentOptions falls back to default options.
        ''' </summary>
        Private _controller As FilePickerController
        ''' <summary>
        ''' Always the controller's own browser, copied in CreateController and cleared in
        ''' DestroyController; the two fields are set and cleared together.
        ''' </summary>
        Private _browser As DRAVOLIOFileBrowser

        ''' <summary>
        ''' The navigation bar, buttons and footer label are created once, registered once in the
        ''' constructor and survive controller rebuilds. Only Dispose unregisters and disposes them.
        ''' </summary>
        Private ReadOnly _navigationBar As New DRAVOLIOFilePickerNavigationBar()

        Private ReadOnly _primaryButton As New DRAVOLIOButton()
        Private ReadOnly _cancelButton As New DRAVOLIOButton()

        ''' <summary>
        ''' Exists only while the controller is in save mode. It is created in
        ''' CreateOrDestroyFileNameBox and torn down in RemoveFileNameBox, so every access checks
        ''' for Nothing.
        ''' </summary>
        Private _fileNameBox As DRAVOLIOTextBox

        ''' <summary>
        ''' Set at the start of Dispose. Deferred fluent callbacks and event handlers check it,
        ''' because they can run after the picker has been disposed.
        ''' </summary>
        Private _disposedLocal As Boolean = False
        ''' <summary>
        ''' The DPI seen by the last Render. It is refreshed every frame before layout, so layout
        ''' always divides by the current frame's DPI.
        ''' </summary>
        Private _lastDpi As Single = 1.0F
        ''' <summary>
        ''' Built by LayoutChildren during Render. It stays Nothing before the first frame and is
        ''' reset to Nothing whenever the shell reports an empty content rectangle.
        ''' </summary>
        Private _layout As FilePickerLayoutInfo = Nothing
        Private ReadOnly _contentRenderer As New DRAVOLIOFilePickerContentRenderer()

        Private ReadOnly _footerLabel As New DRAVOLIOLabel()

        ''' <summary>
        ''' The frame geometry from the last Render, exposed through LastPanelShellResult. Hover and
        ''' pressed flags for the shell's close button are passed into the next frame draw.
        ''' </summary>
        Private _lastShellResult As DRAVOLIOPanelShellResult
        Private _panelShellCloseHover As Boolean
        Private _panelShellClosePressed As Boolean

#End Region

#Region " Events "

        ''' <summary>
        ''' Accepted and Cancelled are relayed from the controller by OnPickerAccepted and
        ''' OnPickerCancelled, which also raise StateChanged right afterwards.
        ''' </summary>
        Public Event Accepted As EventHandler(Of DRAVOLIOFilePickerResultEventArgs)
        Public Event Cancelled As EventHandler
        Public Event StateChanged As EventHandler

        Public Event CurrentPathChanged As EventHandler
        Public Event SelectionChanged As EventHandler
        Public Event ItemsChanged As EventHandler
        ''' <summary>
        ''' These Friend events relay browser context-menu requests and rename failures to code in
        ''' the same assembly. The picker runs the chosen command itself through
        ''' ExecuteItemContextMenuCommand or ExecuteBackgroundContextMenuCommand.
        ''' </summary>
        Friend Event ItemContextMenuRequested As EventHandler(Of DRAVOLIOFilePickerItemContextMenuRequestedEventArgs)
        Friend Event EmptySpaceContextMenuRequested As EventHandler(Of DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs)
        Friend Event InlineRenameFailed As EventHandler(Of DRAVOLIOFilePickerInlineRenameFailedEventArgs)

#End Region

#Region " Construction "

        ''' <summary>
        ''' Creates a FilePickerControl using default file picker options.
        ''' </summary>
        Public Sub New()
            Me.New(New DRAVOLIOFilePickerOptions)
        End Sub

        ''' <summary>
        ''' Creates a FilePickerControl using explicit options.
        ''' </summary>
        ''' <param name="options">Picker options.</param>
        Public Sub New(options As DRAVOLIOFilePickerOptions)
            Me.New(options, Nothing)
        End Sub

        ''' <summary>
        ''' Creates a file picker with an explicit file system provider.
        ''' </summary>
        Friend Sub New(options As DRAVOLIOFilePickerOptions, provider As IFileSystemProvider)
            ' The permanent children are configured and registered before the controller exists.
            ' That way SyncNavigationBarState inside ConfigureNavigationBar sees no controller and
            ' starts the bar with an empty path and Up, Back and Forward disabled.
            Me.ConfigureButtons()
            Me.ConfigureNavigationBar()
            Me.ConfigureFooterLabel()
            Me.RegisterPermanentChildren()
            ' The options are cloned here and cloned again in CreateController, so the caller's
            ' object is never the one the controller holds.
            Me.CreateController(DRAVOLIOFilePickerOptions.SafeClone(options), provider)
        End Sub

        ''' <summary>
        ''' Returns this picker's preferred layout size for participant-driven
        ''' layout consumers. Internal bridge: consumers outside the
        ''' composition graph should call MeasureIntrinsicSize directly.
        ''' </summary>
        ''' <param name="context">Current layout measurement context.</param>
        ''' <returns>Preferred size in logical DIP units.</returns>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize

            ' A null context becomes an infinite available size at default density and scale 1.0
            ' (see CreateSizeContext). The result therefore depends only on the resolver and the
            ' current SizeIntent.
            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize

        End Function

        ''' <summary>
        ''' Returns this picker's minimum layout size for participant-driven
        ''' layout consumers. Internal bridge: consumers outside the
        ''' composition graph should call MeasureIntrinsicSize directly.
        ''' </summary>
        ''' <param name="context">Current layout measurement context.</param>
        ''' <returns>Minimum size in logical DIP units.</returns>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize

            ' Uses the same measurement as GetPreferredLayoutSize and returns its MinSize, so both
            ' values always come from a single resolver call shape.
            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize

        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                             intent As DRAVOLIOSize) _
            As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            ' The intrinsic and float-surface paths both end in MeasureFilePickerSurface with a
            ' normalized intent. That keeps the FilePicker surface kind and sizing rules identical
            ' whichever contract a host uses.
            Return MeasureFilePickerSurface(context, DRAVOLIOSize.Normalize(intent))

        End Function

        Private Function MeasureFloatSurface(context As DRAVOLIOSizeContext,
                                             availableSize As SKSize,
                                             intent As DRAVOLIOSize) _
            As DRAVOLIOSizeResult _
            Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface

            ' A null context is replaced with one built from availableSize, so a float host that
            ' supplies only a size still measures against it.
            Return MeasureFilePickerSurface(EnsureSurfaceSizeContext(context, availableSize),
                                            DRAVOLIOSize.Normalize(intent))

        End Function

        Private Shared Function MeasureFilePickerSurface(context As DRAVOLIOSizeContext,
                                                         intent As DRAVOLIOSize) _
            As DRAVOLIOSizeResult

            ' The context is normalized before its AvailableSize is read, so the resolver never
            ' receives a null context.
            Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

            Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(DRAVOLIOFloatSurfaceKind.FilePicker,
                                                                      normalizedContext,
                                                                      normalizedContext.AvailableSize,
                                                                      intent)

        End Function

        Private Shared Function EnsureSurfaceSizeContext(context As DRAVOLIOSizeContext,
                                                         availableSize As SKSize) _
            As DRAVOLIOSizeContext

            If context IsNot Nothing Then Return context

            ' The fallback context uses default density and scale 1.0, matching the fallback in
            ' CreateSizeContext.
            Return New DRAVOLIOSizeContext(DRAVOLIOIntrinsicControlSizeMetrics.ResolveAvailableSize(Nothing, availableSize),
                                      DRAVOLIOControlDensity.Default,
                                      1.0F,
                                      Nothing)

        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext

            If context Is Nothing Then
                ' With no layout context the picker measures against unbounded space, so the
                ' resolver alone decides the desired size.
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                          DRAVOLIOControlDensity.Default,
                                          1.0F,
                                          Nothing)
            End If

            Return context.ToSizeContext()

        End Function

        Public ReadOnly Property PreferredFocusControl As DRAVOLIOControlBase _
            Implements IMASDefaultFocusProvider.PreferredFocusControl

            Get
                ' In save mode the file-name box takes focus first, so the user can type a name at
                ' once. Otherwise the browser is preferred, and the picker itself is the last
                ' resort.
                If _controller IsNot Nothing AndAlso _controller.IsSaveMode AndAlso _fileNameBox IsNot Nothing Then
                    Return _fileNameBox
                End If

                If _browser IsNot Nothing Then
                    Return _browser
                End If

                Return Me
            End Get
        End Property

        Public Function FocusDefaultInput() As Boolean _
            Implements IMASDefaultFocusProvider.FocusDefaultInput

            ' Follows the same order as PreferredFocusControl but actually moves focus. It returns
            ' False when neither child exists or when focusing throws; the exception is swallowed.
            Try
                If _controller IsNot Nothing AndAlso _controller.IsSaveMode AndAlso _fileNameBox IsNot Nothing Then
                    _fileNameBox.FocusText()
                    Return True
                End If

                If _browser IsNot Nothing Then
                    Me.RequestFocus(_browser)
                    Return True
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Creates a FilePickerControl using the default visual model.
        ''' </summary>
        ''' <returns>A new file picker control using default options.</returns>
        Public Shared Function Create() As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOFilePickerControl
            Return Create()
        End Function

        ''' <summary>
        ''' Creates a file-open picker using default options.
        ''' </summary>
        ''' <returns>A new file picker control configured for file selection.</returns>
        Friend Shared Function OpenFile() As DRAVOLIOFilePickerControl
            ' Builds open-file options titled "Open File" with an empty initial path, an empty
            ' filter and the flags shown. CreateOpenFile is the variant that accepts a path and a
            ' filter.
            Return New DRAVOLIOFilePickerControl(DRAVOLIOFilePickerOptions.OpenFile("Open File",
                                                                          String.Empty,
                                                                          String.Empty,
                                                                          False,
                                                                          False,
                                                                          "",
                                                                          ""))
        End Function

        ''' <summary>
        ''' Creates a file-save picker using default options.
        ''' </summary>
        ''' <returns>A new file picker control configured for save operations.</returns>
        Friend Shared Function SaveFile() As DRAVOLIOFilePickerControl
            ' Builds save-file options titled "Save File" with an empty initial path, filter and
            ' file name and the flags shown. CreateSaveFile is the variant that accepts these
            ' values.
            Return New DRAVOLIOFilePickerControl(DRAVOLIOFilePickerOptions.SaveFile("Save File",
                                                                          String.Empty,
                                                                          String.Empty,
                                                                          String.Empty,
                                                                          True,
                                                                          False,
                                                                          "",
                                                                          ""))
        End Function

        ''' <summary>
        ''' Creates a picker intended for selecting filesystem targets.
        ''' </summary>
        ''' <returns>A new file picker control configured for target selection.</returns>
        Friend Shared Function TargetsPicker() As DRAVOLIOFilePickerControl
            ' Targets mode is limited to folders and drives through the combined selection kinds
            ' flag.
            Return New DRAVOLIOFilePickerControl(DRAVOLIOFilePickerOptions.TargetsPicker(DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive,
                                                                               "Select Targets",
                                                                               String.Empty,
                                                                               False,
                                                                               False,
                                                                               "",
                                                                               False,
                                                                               ""))
        End Function

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOFilePickerControl
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOFilePickerControl
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOFilePickerControl
            ' Negative sizes are clamped to zero. For example, WithBounds(10, 20, -5, 30) gives
            ' the rect (10, 20, 10, 50), a zero-width strip at the requested location.
            SetLocalLayoutBoundsInternal(New SKRect(x,
                                                    y,
                                                    x + Math.Max(0.0F, width),
                                                    y + Math.Max(0.0F, height)))
            Return Me
        End Function

        Public Function WithLocation(x As Single, y As Single) As DRAVOLIOFilePickerControl
            ' The current width and height are kept and only the origin moves. Moving (0, 0, 400,
            ' 300) to (50, 60) gives (50, 60, 450, 360).
            Dim current As SKRect = Me.BoundsLogical
            SetLocalLayoutBoundsInternal(New SKRect(x,
                                                    y,
                                                    x + Math.Max(0.0F, current.Width),
                                                    y + Math.Max(0.0F, current.Height)))
            Return Me
        End Function

        Public Function WithSize(width As Single, height As Single) As DRAVOLIOFilePickerControl
            ' The top-left corner is kept and only the extent changes. Negative sizes collapse to
            ' zero, as in WithBounds.
            Dim current As SKRect = Me.BoundsLogical
            SetLocalLayoutBoundsInternal(New SKRect(current.Left,
                                                    current.Top,
                                                    current.Left + Math.Max(0.0F, width),
                                                    current.Top + Math.Max(0.0F, height)))
            Return Me
        End Function

        Public Function WithOpenFileMode() As DRAVOLIOFilePickerControl
            ' Each With... setter routes through its property. Any property that changes an option
            ' rebuilds the whole controller, so chaining several of them rebuilds once per changed
            ' value.
            Me.Mode = DRAVOLIOFilePickerMode.OpenFile
            Return Me
        End Function

        Public Function WithSaveFileMode() As DRAVOLIOFilePickerControl
            Me.Mode = DRAVOLIOFilePickerMode.SaveFile
            Return Me
        End Function

        Public Function WithTargetsPickerMode() As DRAVOLIOFilePickerControl
            Me.Mode = DRAVOLIOFilePickerMode.PickTargets
            Return Me
        End Function

        Public Function WithTitle(text As String) As DRAVOLIOFilePickerControl
            Me.Title = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithInitialPath(path As String) As DRAVOLIOFilePickerControl
            Me.InitialPath = If(path, String.Empty)
            Return Me
        End Function

        Public Function WithFileName(name As String) As DRAVOLIOFilePickerControl
            Me.FileName = If(name, String.Empty)
            Return Me
        End Function

        Public Function WithFilter(filterText As String) As DRAVOLIOFilePickerControl
            Me.Filter = If(filterText, String.Empty)
            Return Me
        End Function

        Public Function WithFooterText(text As String) As DRAVOLIOFilePickerControl
            Me.FooterText = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithPrimaryButtonText(text As String) As DRAVOLIOFilePickerControl
            Me.PrimaryButtonTextOverride = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithMultiSelect(Optional enabled As Boolean = True) As DRAVOLIOFilePickerControl
            Me.AllowMultiSelect = enabled
            Return Me
        End Function

        Public Function WithSingleSelect() As DRAVOLIOFilePickerControl
            Me.AllowMultiSelect = False
            Return Me
        End Function

        Public Function WithHiddenFiles(Optional visible As Boolean = True) As DRAVOLIOFilePickerControl
            Me.ShowHidden = visible
            Return Me
        End Function

        Public Function WithoutHiddenFiles() As DRAVOLIOFilePickerControl
            Me.ShowHidden = False
            Return Me
        End Function

        Public Function WithOverwriteConfirmation(Optional enabled As Boolean = True) As DRAVOLIOFilePickerControl
            Me.ConfirmOverwrite = enabled
            Return Me
        End Function

        Public Function NavigateToFolder(path As String) As DRAVOLIOFilePickerControl
            ' Routes through NavigateTo, which throws ObjectDisposedException once the picker is
            ' disposed and does nothing before a controller exists.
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

        Public Function FocusDefault() As DRAVOLIOFilePickerControl
            FocusDefaultInput()
            Return Me
        End Function

        ''' <summary>
        ''' The wrapper posts the handler through PostFluentCallback, so it runs after the
        ''' controller's Accepted event has finished. It is skipped if the picker was disposed in
        ''' between.
        ''' </summary>
        Friend Function OnAccepted(handler As EventHandler(Of DRAVOLIOFilePickerResultEventArgs)) As DRAVOLIOFilePickerControl
            If handler Is Nothing Then Return Me
            AddHandler Accepted, Sub(sender, e)
                                     PostFluentCallback(Sub()
                                                            If Not Me._disposedLocal Then handler(Me, e)
                                                        End Sub)
                                 End Sub
            Return Me
        End Function

        Friend Function OnCancelled(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler Is Nothing Then Return Me
            AddHandler Cancelled, Sub(sender, e)
                                      PostFluentCallback(Sub()
                                                             If Not Me._disposedLocal Then handler(Me, EventArgs.Empty)
                                                         End Sub)
                                  End Sub
            Return Me
        End Function

        Friend Function OnStateChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            ' Unlike the Accepted and Cancelled overloads, these plain handlers are attached
            ' directly and run synchronously while the event is raised.
            If handler IsNot Nothing Then AddHandler StateChanged, handler
            Return Me
        End Function

        Friend Function OnCurrentPathChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then AddHandler CurrentPathChanged, handler
            Return Me
        End Function

        Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then AddHandler SelectionChanged, handler
            Return Me
        End Function

        Friend Function OnItemsChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then AddHandler ItemsChanged, handler
            Return Me
        End Function

        Friend Function OnAccepted(action As Action(Of DRAVOLIOFilePickerControl, DRAVOLIOFilePickerResult)) As DRAVOLIOFilePickerControl
            If action Is Nothing Then Return Me
            ' The result is captured when the event fires, before the callback is posted, so the
            ' deferred action sees that result rather than whatever state exists when it runs.
            ' Events with null arguments are ignored.
            AddHandler Accepted, Sub(sender, e)
                                     If e IsNot Nothing Then
                                         Dim resultSnapshot As DRAVOLIOFilePickerResult = e.Result
                                         PostFluentCallback(Sub()
                                                                If Not Me._disposedLocal Then action(Me, resultSnapshot)
                                                            End Sub)
                                     End If
                                 End Sub
            Return Me
        End Function

        Friend Function OnCancelled(action As Action(Of DRAVOLIOFilePickerControl)) As DRAVOLIOFilePickerControl
            If action Is Nothing Then Return Me
            AddHandler Cancelled, Sub()
                                      PostFluentCallback(Sub()
                                                             If Not Me._disposedLocal Then action(Me)
                                                         End Sub)
                                  End Sub
            Return Me
        End Function

        Friend Function OnCurrentPathChanged(action As Action(Of DRAVOLIOFilePickerControl, String)) As DRAVOLIOFilePickerControl
            If action Is Nothing Then Return Me
            ' The path is read from the controller when the event fires, synchronously, rather
            ' than being carried in the event arguments.
            AddHandler CurrentPathChanged, Sub(sender, e) action(Me, Me.CurrentPath)
            Return Me
        End Function

        Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOFilePickerControl, String)) As DRAVOLIOFilePickerControl
            If action Is Nothing Then Return Me
            AddHandler SelectionChanged, Sub(sender, e) action(Me, Me.SelectedPath)
            Return Me
        End Function

        Friend Function OnSelectedPathsChanged(action As Action(Of DRAVOLIOFilePickerControl, IReadOnlyList(Of String))) _
            As DRAVOLIOFilePickerControl

            If action Is Nothing Then Return Me
            ' Shares the SelectionChanged event with OnSelectionChanged, but passes a fresh list
            ' from SelectedPaths that leaves out blank paths.
            AddHandler SelectionChanged, Sub(sender, e) action(Me, Me.SelectedPaths)
            Return Me
        End Function

        Friend Sub ExecuteItemContextMenuCommand(commandId As String, entry As FileSystemEntry)
            ' Commands are ignored after disposal, while the picker is disabled and for a null
            ' entry.
            If _disposedLocal OrElse Not Me.Enabled OrElse entry Is Nothing Then Return

            ' Command ids are trimmed before matching, so " filePicker.copy " also matches.
            ' Unknown or null ids fall through to Case Else and do nothing.
            Select Case (If(commandId, String.Empty)).Trim()
                Case "filePicker.open"
                    OpenEntry(entry)

                Case "filePicker.openInWindows"
                    OpenEntryInWindowsShell(entry)

                Case "filePicker.copy"
                    CopyEntryToClipboard(entry, cut:=False)

                Case "filePicker.cut"
                    CopyEntryToClipboard(entry, cut:=True)

                Case "filePicker.copyPath"
                    CopyEntryPathToClipboard(entry)

                Case "filePicker.delete"
                    DeleteEntryToRecycleBin(entry)

                Case "filePicker.properties"
                    ShowEntryProperties(entry)

                Case "filePicker.rename"
                    BeginInlineRenameEntry(entry)

                Case Else
            End Select
        End Sub

        Friend Sub ExecuteBackgroundContextMenuCommand(commandId As String)
            If _disposedLocal OrElse Not Me.Enabled Then Return

            ' The background commands act on the current folder rather than on an item.
            Select Case (If(commandId, String.Empty)).Trim()
                Case "filePicker.paste"
                    PasteClipboardIntoCurrentFolder()

                Case "filePicker.refresh"
                    RefreshItems()

                Case Else
            End Select
        End Sub

        Friend Function BeginInlineRenameEntry(entry As FileSystemEntry) As Boolean
            ' Rename needs a live, enabled picker with a browser, and an entry that is a real,
            ' existing file or folder other than a drive root (see CanModifyPhysicalEntry).
            If _disposedLocal OrElse Not Me.Enabled OrElse entry Is Nothing OrElse _browser Is Nothing Then
                Return False
            End If

            If Not CanModifyPhysicalEntry(entry) Then
                Return False
            End If

            ' The entry is selected and scrolled into view before editing begins.
            ' SelectBrowserEntry matches by reference, so an entry object from an earlier listing
            ' is not found.
            SelectBrowserEntry(entry)
            Return _browser.BeginInlineRenameEntry(entry)
        End Function

        Friend Function TryRenameEntry(entry As FileSystemEntry,
                                       newName As String,
                                       ByRef errorMessage As String) As Boolean

            ' errorMessage is always assigned, to empty on success or to a user-facing reason on
            ' failure. OnBrowserInlineRenameCommitted passes that reason on to the browser.
            errorMessage = String.Empty

            If _disposedLocal OrElse Not Me.Enabled Then
                errorMessage = "File Picker is not available."
                Return False
            End If

            If entry Is Nothing Then
                errorMessage = "No item was selected for rename."
                Return False
            End If

            If Not CanModifyPhysicalEntry(entry) Then
                errorMessage = "This item cannot be renamed from File Picker."
                Return False
            End If

            ' The old path must still exist on disk, because the entry may be stale after another
            ' process changed the folder.
            Dim oldPath As String = ResolveExistingPhysicalPath(entry)
            If oldPath.Length <= 0 Then
                errorMessage = "The selected item no longer exists."
                Return False
            End If

            ' The name is trimmed before validation and before it is combined into the new path,
            ' so " a.txt " becomes "a.txt".
            Dim cleanName As String = (If(newName, String.Empty)).Trim()
            If Not ValidateFileSystemName(cleanName, errorMessage) Then
                Return False
            End If

            Dim parentFolder As String = String.Empty
            Try
                ' Path.GetDirectoryName can throw for malformed paths. It returns Nothing for a
                ' root, which the blank check below then rejects.
                parentFolder = System.IO.Path.GetDirectoryName(oldPath)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                errorMessage = "Could not resolve the parent folder."
                Return False
            End Try

            If String.IsNullOrWhiteSpace(parentFolder) OrElse Not System.IO.Directory.Exists(parentFolder) Then
                errorMessage = "Could not resolve the parent folder."
                Return False
            End If

            ' For example, renaming C:\Work\report.txt to "Report.txt" gives C:\Work\Report.txt.
            ' It differs from the old path in case only, so it passes the ordinal check below.
            Dim newPath As String = System.IO.Path.Combine(parentFolder, cleanName)

            ' A name that resolves to exactly the same path returns True without touching the
            ' disk. A rename that only changes letter case still moves the item.
            If String.Equals(oldPath, newPath, StringComparison.Ordinal) Then
                Return True
            End If

            ' A name collision with either a file or a folder is rejected before any move is
            ' attempted. A case-only rename finds the item itself, so it is not a collision,
            ' unless the folder holds a separate item spelled exactly like the new name.
            Dim caseOnlyChange As Boolean = String.Equals(oldPath, newPath, StringComparison.OrdinalIgnoreCase) AndAlso
                Not System.IO.Directory.GetFileSystemEntries(parentFolder).Any(Function(entryPath) String.Equals(System.IO.Path.GetFileName(entryPath), cleanName, StringComparison.Ordinal))
            ' In the report.txt example, File.Exists on C:\Work\Report.txt would find the item
            ' itself on a case-insensitive volume. The caseOnlyChange flag prevents that from
            ' being reported as a collision.
            If Not caseOnlyChange AndAlso
               (System.IO.File.Exists(newPath) OrElse System.IO.Directory.Exists(newPath)) Then
                errorMessage = "An item with the same name already exists."
                Return False
            End If

            Try
                If System.IO.File.Exists(oldPath) Then
                    System.IO.File.Move(oldPath, newPath)

                ElseIf System.IO.Directory.Exists(oldPath) Then
                    ' Directory.Move refuses two paths that differ only in case, so a case-only
                    ' rename goes through a temporary name.
                    If caseOnlyChange Then
                        ' The temporary name is a GUID in "N" format, 32 hex digits with no
                        ' dashes, placed in the same parent folder so that the move stays a
                        ' rename.
                        Dim tempPath As String = System.IO.Path.Combine(parentFolder, Guid.NewGuid().ToString("N"))
                        System.IO.Directory.Move(oldPath, tempPath)
                        oldPath = tempPath
                    End If
                    System.IO.Directory.Move(oldPath, newPath)

                Else
                    errorMessage = "The selected item no longer exists."
                    Return False
                End If

                ' After a successful move the listing is reloaded, and the new name is selected by
                ' a culture-aware, case-insensitive match.
                RefreshItems()
                RestoreSelectionByName(cleanName)
                Return True

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                ' The exception message is passed back as the error text, with a generic message
                ' when it is blank.
                errorMessage = If(String.IsNullOrWhiteSpace(ex.Message), "Rename failed.", ex.Message)
                Return False
            End Try

        End Function

        Private Sub OpenEntry(entry As FileSystemEntry)
            If entry Is Nothing Then Return

            ' The entry is selected first, so the AcceptSelection call below works on this entry
            ' rather than on an earlier selection.
            SelectBrowserEntry(entry)

            Dim path As String = ResolveEntryPath(entry)

            ' Only folder-like entries that exist as a directory on disk are navigated into; other
            ' folder-like entries fall through to the mode handling below.
            If entry.IsFolderLike AndAlso path.Length > 0 AndAlso System.IO.Directory.Exists(path) Then
                NavigateTo(path)
                Return
            End If

            If _controller Is Nothing Then Return

            ' In save mode, opening a file copies its name into the file-name box through the
            ' FileName setter, and opening never accepts. Accepting is left to the primary button.
            If Me.CurrentOptions.Mode = DRAVOLIOFilePickerMode.SaveFile Then
                If entry.IsFile Then
                    Me.FileName = entry.Name
                End If

                Return
            End If

            ' In open-file and targets modes, opening an item accepts the current selection
            ' immediately.
            _controller.AcceptSelection()

        End Sub

        Private Shared Sub OpenEntryInWindowsShell(entry As FileSystemEntry)
            If entry Is Nothing Then Return

            Dim path As String = ResolveExistingPhysicalPath(entry)
            If path.Length <= 0 Then Return

            Try
                Dim arguments As String

                ' For a file, Explorer is started with /select,"path", which opens the containing
                ' folder with the file highlighted. For a folder, the quoted path alone opens the
                ' folder itself.
                If System.IO.File.Exists(path) Then
                    arguments = "/select," & QuoteShellPath(path)
                Else
                    arguments = QuoteShellPath(path)
                End If

                Dim psi As New ProcessStartInfo() With {
                    .FileName = "explorer.exe",
                    .Arguments = arguments,
                    .UseShellExecute = True
                }

                ' The Process object is released at once, since nothing waits on Explorer. Using
                ' also accepts a Nothing result from Process.Start.
                Using startedProcess As Process = Process.Start(psi)
                End Using
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try

        End Sub

        Private Shared Sub ShowEntryProperties(entry As FileSystemEntry)
            If entry Is Nothing Then Return

            Dim path As String = ResolveExistingPhysicalPath(entry)
            If path.Length <= 0 Then Return

            ' The shell properties helper is tried first. The "properties" verb through
            ' ShellExecute is only the fallback when the helper returns False.
            If DRAVOLIOWindowsShellProperties.ShowProperties(path) Then
                Return
            End If

            Try
                Dim psi As New ProcessStartInfo(path) With {
                    .Verb = "properties",
                    .UseShellExecute = True
                }

                Using startedProcess As Process = Process.Start(psi)
                End Using
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

        End Sub

        Private Shared Sub CopyEntryPathToClipboard(entry As FileSystemEntry)
            If entry Is Nothing Then Return

            ' Uses ResolveEntryPath without an existence check, so any entry with a non-blank
            ' FullPath can have its path copied, even if it is not on disk.
            Dim path As String = ResolveEntryPath(entry)
            If path.Length <= 0 Then Return

            Try
                Clipboard.SetText(path)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
            End Try

        End Sub

        Private Shared Sub CopyEntryToClipboard(entry As FileSystemEntry, cut As Boolean)
            If entry Is Nothing Then Return

            Dim path As String = ResolveExistingPhysicalPath(entry)
            If path.Length <= 0 Then Return
            ' Copy needs only an existing path. Cut also needs a modifiable entry, so a drive root
            ' can be copied but never cut.
            If cut AndAlso Not CanModifyPhysicalEntry(entry) Then Return

            Try
                Dim paths As New System.Collections.Specialized.StringCollection()
                paths.Add(path)

                Dim data As New DataObject()
                data.SetFileDropList(paths)

                ' The drop effect is written as the 4-byte integer of DragDropEffects: Copy is 1
                ' and Move is 2. On a little-endian machine a cut stores the bytes 02 00 00 00,
                ' which IsClipboardCutOperation reads back when pasting.
                Dim effect As Integer = If(cut, CInt(DragDropEffects.Move), CInt(DragDropEffects.Copy))
                Dim effectBytes() As Byte = BitConverter.GetBytes(effect)
                Dim dropEffect As New MemoryStream(effectBytes)
                data.SetData("Preferred DropEffect", dropEffect)

                ' Passing True asks the clipboard to keep the data after this application exits.
                Clipboard.SetDataObject(data, True)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
            End Try

        End Sub

        Private Sub DeleteEntryToRecycleBin(entry As FileSystemEntry)
            If entry Is Nothing Then Return
            If Not CanModifyPhysicalEntry(entry) Then Return

            Dim path As String = ResolveExistingPhysicalPath(entry)
            If path.Length <= 0 Then Return

            Try
                If System.IO.File.Exists(path) Then
                    ' UIOption.AllDialogs lets the shell show its own confirmation and progress
                    ' dialogs. RecycleOption.SendToRecycleBin keeps the item recoverable instead
                    ' of deleting it permanently.
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(path,
                                                                       UIOption.AllDialogs,
                                                                       RecycleOption.SendToRecycleBin)

                ElseIf System.IO.Directory.Exists(path) Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(path,
                                                                            UIOption.AllDialogs,
                                                                            RecycleOption.SendToRecycleBin)
                End If

                ' The refresh only runs when no exception was thrown, so the listing is reloaded
                ' only after a delete call that returned normally.
                RefreshItems()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

        End Sub

        Private Sub PasteClipboardIntoCurrentFolder()
            ' The target is the browser's current path, and only when it exists as a directory.
            ' Virtual or root listings without such a path make paste do nothing.
            Dim targetFolder As String = ResolveCurrentFolderPhysicalPath()
            If targetFolder.Length <= 0 Then Return

            Dim paths As System.Collections.Specialized.StringCollection = Nothing
            Dim cutOperation As Boolean = False

            Try
                ' Only file-drop lists are pasted. Text or other clipboard content is ignored, and
                ' clipboard read errors end the paste silently.
                If Not Clipboard.ContainsFileDropList() Then
                    Return
                End If

                paths = Clipboard.GetFileDropList()
                cutOperation = IsClipboardCutOperation()

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
                Return
            End Try

            If paths Is Nothing OrElse paths.Count = 0 Then
                Return
            End If

            Dim successCount As Integer = 0
            Dim hadFailure As Boolean = False

            ' Each source is handled independently. Blank entries are skipped without counting as
            ' failures, and one failed item does not stop the rest.
            For Each sourcePath As String In paths
                Dim path As String = (If(sourcePath, String.Empty)).Trim()
                If path.Length <= 0 Then Continue For

                If CopyOrMoveFileSystemEntry(path, targetFolder, cutOperation) Then
                    successCount += 1
                Else
                    hadFailure = True
                End If
            Next

            ' A cut clears the clipboard only when at least one item moved and none failed. If any
            ' item failed, the clipboard list is kept so the paste can be retried.
            If cutOperation AndAlso successCount > 0 AndAlso Not hadFailure Then
                Try
                    System.Windows.Forms.Clipboard.Clear()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
                End Try
            End If

            If successCount > 0 Then
                RefreshItems()
            End If

        End Sub

        Private Shared Function CopyOrMoveFileSystemEntry(sourcePath As String,
                                                          targetFolder As String,
                                                          cutOperation As Boolean) _
            As Boolean

            ' Returns False for blank inputs or a target folder that does not exist, before
            ' touching the disk.
            If String.IsNullOrWhiteSpace(sourcePath) Then Return False
            If String.IsNullOrWhiteSpace(targetFolder) Then Return False
            If Not System.IO.Directory.Exists(targetFolder) Then Return False

            Try
                ' The trailing backslash is trimmed, so a folder path such as C:\Data\Docs\ still
                ' yields the name "Docs". If no name is left, the item counts as a failure.
                Dim itemName As String = System.IO.Path.GetFileName(sourcePath.TrimEnd("\"c))
                If String.IsNullOrWhiteSpace(itemName) Then Return False

                Dim targetPath As String = System.IO.Path.Combine(targetFolder, itemName)

                If System.IO.File.Exists(sourcePath) Then
                    If cutOperation Then
                        ' Moves and copies use the Visual Basic FileIO helpers with all dialogs
                        ' shown. UICancelOption.ThrowException makes a cancelled dialog throw, and
                        ' that exception is caught below and reported as False.
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(sourcePath,
                                                                         targetPath,
                                                                         UIOption.AllDialogs,
                                                                         UICancelOption.ThrowException)
                    Else
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(sourcePath,
                                                                         targetPath,
                                                                         UIOption.AllDialogs,
                                                                         UICancelOption.ThrowException)
                    End If

                    Return True
                End If

                ' A source that is neither an existing file nor an existing directory falls
                ' through to False.
                If System.IO.Directory.Exists(sourcePath) Then
                    If cutOperation Then
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(sourcePath,
                                                                              targetPath,
                                                                              UIOption.AllDialogs,
                                                                              UICancelOption.ThrowException)
                    Else
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(sourcePath,
                                                                              targetPath,
                                                                              UIOption.AllDialogs,
                                                                              UICancelOption.ThrowException)
                    End If

                    Return True
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
            End Try

            Return False

        End Function

        Private Function ResolveCurrentFolderPhysicalPath() As String
            ' CurrentPath comes from the controller, and an empty result means there is no current
            ' folder to paste into.
            Dim path As String = (If(Me.CurrentPath, String.Empty)).Trim()
            If path.Length <= 0 Then Return String.Empty

            Try
                If System.IO.Directory.Exists(path) Then Return path
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

            Return String.Empty

        End Function

        ''' <summary>
        ''' Reads back the preferred drop effect, which CopyEntryToClipboard or another program may
        ''' have stored. It accepts a MemoryStream, a byte array or an Integer, and anything else
        ''' counts as a copy.
        ''' </summary>
        Private Shared Function IsClipboardCutOperation() As Boolean
            Try
                Dim data As IDataObject = Clipboard.GetDataObject()
                If data Is Nothing Then Return False

                Dim value As Object = data.GetData("Preferred DropEffect")
                If value Is Nothing Then Return False

                Dim effect As Integer = 0

                If TypeOf value Is MemoryStream Then
                    Using ms As MemoryStream = CType(value, MemoryStream)
                        Dim bytes() As Byte = ms.ToArray()
                        ' Fewer than four bytes leaves the effect at 0, which is treated as not a
                        ' cut.
                        If bytes.Length >= 4 Then
                            effect = BitConverter.ToInt32(bytes, 0)
                        End If
                    End Using

                ElseIf TypeOf value Is Byte() Then
                    Dim bytes() As Byte = CType(value, Byte())
                    If bytes.Length >= 4 Then
                        effect = BitConverter.ToInt32(bytes, 0)
                    End If

                ElseIf TypeOf value Is Integer Then
                    effect = CInt(value)
                End If

                ' Only an exact Move value means cut; for example, a stored effect of 1 (Copy)
                ' gives False.
                Return (effect = CInt(DragDropEffects.Move))

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Trims the name, then rejects an empty name, the reserved names "." and "..", and any
        ''' character from Path.GetInvalidFileNameChars, such as the backslash in "a\b".
        ''' </summary>
        Private Shared Function ValidateFileSystemName(name As String,
                                                       ByRef errorMessage As String) As Boolean

            errorMessage = String.Empty

            Dim cleanName As String = (If(name, String.Empty)).Trim()

            If cleanName.Length = 0 Then
                errorMessage = "Name cannot be empty."
                Return False
            End If

            If cleanName = "." OrElse cleanName = ".." Then
                errorMessage = "This name is reserved."
                Return False
            End If

            If cleanName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
                errorMessage = "The name contains characters that are not allowed in file names."
                Return False
            End If

            Return True

        End Function

        Private Shared Function CanModifyPhysicalEntry(entry As FileSystemEntry) As Boolean
            If entry Is Nothing Then Return False

            ' Only plain files and folders qualify. Any other entry type is refused before the
            ' disk is checked.
            Select Case entry.EntryType
                Case FileSystemEntryType.File,
                     FileSystemEntryType.Folder
                    ' Supported physical item.

                Case Else
                    Return False
            End Select

            Dim path As String = ResolveExistingPhysicalPath(entry)
            If path.Length <= 0 Then Return False

            Try
                ' Drive roots are refused by comparing the trimmed path with its trimmed root. For
                ' C:\, both sides become "C:" and match; for C:\Data\, "C:\Data" differs from "C:"
                ' and is allowed.
                Dim rootPath As String = System.IO.Path.GetPathRoot(path)
                Dim cleanPath As String = path.TrimEnd("\"c)
                Dim cleanRoot As String = (If(rootPath, String.Empty)).TrimEnd("\"c)

                If cleanRoot.Length > 0 AndAlso
                   String.Equals(cleanPath, cleanRoot, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                Return False
            End Try

            Return True
        End Function

        Private Shared Function ResolveExistingPhysicalPath(entry As FileSystemEntry) As String
            ' Returns the trimmed path only while a file or directory exists there. Otherwise, or
            ' when the existence check throws, it returns an empty string, which callers test with
            ' Length <= 0.
            Dim path As String = ResolveEntryPath(entry)
            If path.Length <= 0 Then Return String.Empty

            Try
                If System.IO.File.Exists(path) OrElse System.IO.Directory.Exists(path) Then
                    Return path
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

            Return String.Empty

        End Function

        Private Shared Function ResolveEntryPath(entry As FileSystemEntry) As String
            If entry Is Nothing Then Return String.Empty
            ' A null entry or a null FullPath becomes an empty string, and the result is always
            ' trimmed.
            Return (If(entry.FullPath, String.Empty)).Trim()
        End Function

        Private Shared Function QuoteShellPath(path As String) As String
            Dim value As String = If(path, String.Empty)
            ' The path is wrapped in double quotes so that spaces survive Explorer's argument
            ' parsing. Quotes inside the path are not escaped.
            Return """" & value & """"
        End Function

        Private Sub SelectBrowserEntry(entry As FileSystemEntry)
            If entry Is Nothing Then Return
            If _browser Is Nothing Then Return

            ' Matches by object reference, not by path. An entry from an earlier listing, before a
            ' refresh rebuilt the items, selects nothing.
            For i As Integer = 0 To _browser.Items.Count - 1
                If Object.ReferenceEquals(_browser.Items(i), entry) Then
                    _browser.SelectIndex(i)
                    _browser.EnsureVisible(i)
                    Exit For
                End If
            Next
        End Sub

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFilePickerControl
            ' Sets the size intent that both the measurement contracts and the responsive layout
            ' plan in Render read.
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        Private ReadOnly Property LastPanelShellResult As DRAVOLIOPanelShellResult _
            Implements IMASPanelShellHostedContent.LastPanelShellResult

            Get
                Return _lastShellResult
            End Get
        End Property

        Private ReadOnly Property PanelShellDragEnabled As Boolean _
            Implements IMASPanelShellHostedContent.PanelShellDragEnabled

            Get
                ' The shell frame is always draggable and always shows a close button.
                Return True
            End Get
        End Property

        Private ReadOnly Property PanelShellCloseEnabled As Boolean _
            Implements IMASPanelShellHostedContent.PanelShellCloseEnabled

            Get
                Return True
            End Get
        End Property

        Private Sub SetPanelShellCloseButtonInteraction(isHover As Boolean,
                                                        isPressed As Boolean) _
            Implements IMASPanelShellHostedContent.SetPanelShellCloseButtonInteraction

            ' A disabled or disposed picker forces both flags off, so the close button never
            ' appears hot while it cannot act.
            If _disposedLocal OrElse Not Me.Enabled Then
                isHover = False
                isPressed = False
            End If

            ' Unchanged flags return early, which avoids repainting on every pointer move over the
            ' button.
            If Me._panelShellCloseHover = isHover AndAlso Me._panelShellClosePressed = isPressed Then
                Return
            End If

            Me._panelShellCloseHover = isHover
            Me._panelShellClosePressed = isPressed

            SafeInvalidate()
        End Sub

        Private Function RequestPanelShellClose() As Boolean _
            Implements IMASPanelShellHostedContent.RequestPanelShellClose

            ' Interaction flags are cleared before cancelling, so the next frame does not draw a
            ' stale pressed button. CancelSelection throws if the picker is already disposed.
            Me._panelShellCloseHover = False
            Me._panelShellClosePressed = False

            CancelSelection()
            Return True
        End Function

        Public Property FooterText As String
            Get
                Return CurrentOptions.FooterText
            End Get

            Set(value As String)
                ' Comparison is ordinal, so a change of letter case still counts as a change and
                ' rebuilds the controller.
                Dim newText As String = If(value, String.Empty)

                If String.Equals(CurrentOptions.FooterText, newText, StringComparison.Ordinal) Then
                    Return
                End If

                UpdateOptions(Sub(o) o.FooterText = newText,
                              fullRebuild:=False,
                              keepPath:=True)
            End Set
        End Property

        ''' <summary>
        ''' Gets a snapshot of the current picker options.
        ''' </summary>
        Public ReadOnly Property PickerOptions As DRAVOLIOFilePickerOptions
            Get
                ' Each read returns a new clone, so changing the returned object has no effect on
                ' the picker; pass it to ApplyOptions to apply it.
                Return GetOptionsSnapshot()
            End Get
        End Property

        Friend ReadOnly Property Browser As DRAVOLIOFileBrowser
            Get
                Return _browser
            End Get
        End Property

#End Region

#Region " Properties "

        ''' <summary>
        ''' Gets or sets the picker mode.
        ''' </summary>
        Public Property Mode As DRAVOLIOFilePickerMode
            Get
                ' Reads from the controller's live options, or from fresh default options when no
                ' controller exists.
                Return CurrentOptions.Mode
            End Get

            Set(value As DRAVOLIOFilePickerMode)
                If CurrentOptions.Mode = value Then
                    Return
                End If

                ' Mode changes the visible action layout, so it requires a
                ' controller rebuild and button rebuild.
                UpdateOptions(Sub(o)
                                  o.Mode = value
                                  o.Normalize()
                              End Sub,
                              fullRebuild:=True,
                              keepPath:=True)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the reusable embedded panel-shell title.
        ''' </summary>
        Public Property Title As String
            Get
                Return CurrentOptions.Title
            End Get

            Set(value As String)
                Dim newTitle As String = If(value, String.Empty)

                If String.Equals(CurrentOptions.Title, newTitle, StringComparison.Ordinal) Then
                    Return
                End If

                ' Title is pure configuration.
                UpdateOptions(Sub(o) o.Title = newTitle,
                              fullRebuild:=False,
                              keepPath:=True)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the initial / current path configured for the picker.
        ''' Assigning this property navigates to the new path.
        ''' </summary>
        Public Property InitialPath As String
            Get
                Return CurrentOptions.InitialPath
            End Get

            Set(value As String)
                ' Setting the value navigates through NavigateTo instead of rebuilding, so it
                ' throws once the picker is disposed and does nothing before a controller exists.
                NavigateTo(If(value, String.Empty))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the file name used by save-file mode.
        ''' Setting this value performs the same operation as typing
        ''' into the internal save file-name textbox.
        ''' </summary>
        Public Property FileName As String
            Get
                Return CurrentOptions.FileName
            End Get

            Set(value As String)
                Dim newName As String = If(value, String.Empty)

                ' The name is pushed into the controller first, then mirrored into the text box
                ' only when the text differs, so an equal value does not reassign the box.
                If _controller IsNot Nothing Then
                    _controller.SaveFileName = newName
                End If

                If _fileNameBox IsNot Nothing AndAlso
                   Not String.Equals(_fileNameBox.Text, newName, StringComparison.Ordinal) Then
                    _fileNameBox.Text = newName
                End If

                RaiseStateChanged()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether multi-select is allowed.
        ''' </summary>
        Public Property AllowMultiSelect As Boolean
            Get
                Return CurrentOptions.AllowMultiSelect
            End Get

            Set(value As Boolean)
                If CurrentOptions.AllowMultiSelect = value Then
                    Return
                End If

                ' Multi-select changes browser behavior and can affect which
                ' selected items are accepted by the controller.
                UpdateOptions(Sub(o)
                                  o.AllowMultiSelect = value
                                  o.Normalize()
                              End Sub,
                              fullRebuild:=True,
                              keepPath:=True)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether hidden files are shown.
        ''' </summary>
        Public Property ShowHidden As Boolean
            Get
                Return CurrentOptions.ShowHidden
            End Get

            Set(value As Boolean)
                If CurrentOptions.ShowHidden = value Then
                    Return
                End If

                ' Keep browser state synchronized before storing the option.
                If _browser IsNot Nothing Then
                    _browser.ShowHidden = value
                End If

                UpdateOptions(Sub(o) o.ShowHidden = value,
                              fullRebuild:=False,
                              keepPath:=True)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the filter string.
        ''' </summary>
        Public Property Filter As String
            Get
                Return CurrentOptions.Filter
            End Get

            Set(value As String)
                ' The filter is normalized before comparison, and the comparison ignores case. A
                ' value differing from the current filter only by letter case is therefore treated
                ' as unchanged.
                Dim newFilter As String = DRAVOLIOFilePickerOptions.NormalizeFilter(value)

                If String.Equals(CurrentOptions.Filter,
                                 newFilter,
                                 StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                ' Keep browser filtering synchronized before storing the option.
                If _browser IsNot Nothing Then
                    _browser.Filter = newFilter
                End If

                UpdateOptions(Sub(o) o.Filter = newFilter,
                                     fullRebuild:=False,
                                     keepPath:=True)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether overwrite confirmation is requested
        ''' by higher-level save flows.
        ''' </summary>
        Public Property ConfirmOverwrite As Boolean
            Get
                Return CurrentOptions.ConfirmOverwrite
            End Get

            Set(value As Boolean)
                If CurrentOptions.ConfirmOverwrite = value Then
                    Return
                End If

                UpdateOptions(Sub(o) o.ConfirmOverwrite = value,
                              fullRebuild:=False,
                              keepPath:=True)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the primary action button text override.
        ''' Empty string means the mode default is used.
        ''' </summary>
        Public Property PrimaryButtonTextOverride As String
            Get
                Return CurrentOptions.PrimaryButtonTextOverride
            End Get

            Set(value As String)
                Dim newText As String = If(value, String.Empty)

                If String.Equals(CurrentOptions.PrimaryButtonTextOverride,
                                 newText,
                                 StringComparison.Ordinal) Then
                    Return
                End If

                ' Button text is dynamic; rebuild buttons after the option update.
                UpdateOptions(Sub(o) o.PrimaryButtonTextOverride = newText,
                                     fullRebuild:=False,
                                     keepPath:=True)
            End Set
        End Property

        ''' <summary>
        ''' Gets the current path stored in the picker state.
        ''' </summary>
        Public ReadOnly Property CurrentPath As String
            Get
                ' Every selection and path accessor returns an empty value rather than throwing
                ' when there is no controller, for example after disposal.
                If _controller Is Nothing Then Return String.Empty
                Return _controller.CurrentPath
            End Get
        End Property

        ''' <summary>
        ''' Gets the currently selected browser item.
        ''' </summary>
        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                If _controller Is Nothing Then Return Nothing
                Return _controller.SelectedItem
            End Get
        End Property

        ''' <summary>
        ''' Gets the full path of the currently selected item, or String.Empty.
        ''' </summary>
        Public ReadOnly Property SelectedPath As String
            Get
                If _controller Is Nothing OrElse _controller.SelectedItem Is Nothing Then
                    Return String.Empty
                End If

                Return If(_controller.SelectedItem.FullPath, String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' Gets all selected item paths.
        ''' </summary>
        Public ReadOnly Property SelectedPaths As IReadOnlyList(Of String)
            Get
                ' Builds a new list on every read from the controller's SelectedItems, trimming
                ' each path and skipping null items and blank paths. With no controller the list
                ' is empty.
                Dim result As New List(Of String)

                If _controller Is Nothing Then
                    Return result
                End If

                For Each item As FileSystemEntry In _controller.SelectedItems
                    If item IsNot Nothing Then
                        Dim path As String = (If(item.FullPath, String.Empty)).Trim()
                        If path.Length > 0 Then
                            result.Add(path)
                        End If
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Gets the selected browser index.
        ''' </summary>
        Public ReadOnly Property SelectedIndex As Integer
            Get
                If _browser Is Nothing Then Return -1
                ' Returns -1 when there is no browser.
                Return _browser.SelectedIndex
            End Get
        End Property

        ''' <summary>
        ''' Gets whether the current selection can be accepted.
        ''' </summary>
        Public ReadOnly Property CanAccept As Boolean
            Get
                If _controller Is Nothing Then Return False
                Return _controller.CanAccept
            End Get
        End Property

        ''' <summary>
        ''' Gets whether save-file mode is active.
        ''' </summary>
        Public ReadOnly Property IsSaveMode As Boolean
            Get
                ' The mode checks read the options rather than the controller directly, so they
                ' report the default mode when no controller exists.
                Return CurrentOptions.Mode = DRAVOLIOFilePickerMode.SaveFile
            End Get
        End Property

        ''' <summary>
        ''' Gets whether open-file mode is active.
        ''' </summary>
        Public ReadOnly Property IsOpenFileMode As Boolean
            Get
                Return CurrentOptions.Mode = DRAVOLIOFilePickerMode.OpenFile
            End Get
        End Property

        ''' <summary>
        ''' Gets whether pick-targets mode is active.
        ''' </summary>
        Public ReadOnly Property IsPickTargetsMode As Boolean
            Get
                Return CurrentOptions.Mode = DRAVOLIOFilePickerMode.PickTargets
            End Get
        End Property

#End Region

#Region " Actions "

        ''' <summary>
        ''' Applies a full picker options object and rebuilds the internal content.
        ''' </summary>
        ''' <param name="options">New picker options.</param>
        Public Sub ApplyOptions(options As DRAVOLIOFilePickerOptions)
            If options Is Nothing Then
                ' Unlike the property setters, a null options object is rejected with an exception
                ' instead of being ignored.
                Throw New ArgumentNullException(NameOf(options))
            End If

            ' keepPath is False, so the folder and selection from the previous controller are
            ' dropped and the new options decide where browsing starts.
            RebuildWithOptions(DRAVOLIOFilePickerOptions.SafeClone(options),
                               fullRebuild:=True,
                               keepPath:=False)
        End Sub

        ''' <summary>
        ''' Accepts the current selection.
        ''' </summary>
        ''' <returns>The resulting picker state.</returns>
        Public Function AcceptSelection() As DRAVOLIOFilePickerResult
            ThrowIfDisposed()

            ' Copies the text box into the controller before accepting, so a name typed without a
            ' TextChanged update is still included in the result.
            SyncControllerSaveFileNameFromTextBox()

            If _controller Is Nothing Then
                ' Without a controller, an empty result object is returned instead of raising
                ' Accepted.
                Return New DRAVOLIOFilePickerResult
            End If

            Return _controller.AcceptSelection()
        End Function

        ''' <summary>
        ''' Cancels the picker.
        ''' </summary>
        Public Sub CancelSelection()
            ThrowIfDisposed()

            If _controller IsNot Nothing Then
                _controller.CancelSelection()
            End If
        End Sub

        '------------------------------------------------------------------------------
        ' Navigation
        '------------------------------------------------------------------------------

        ''' <summary>
        ''' Loads the root view.
        ''' </summary>
        Public Sub LoadRoots()
            ThrowIfDisposed()

            If _controller Is Nothing Then Return

            ' Each navigation action changes the controller first, then syncs the navigation bar,
            ' raises StateChanged and repaints, so listeners see the new path and history flags.
            _controller.LoadRoots()
            SyncNavigationBarState()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Refreshes the current directory view.
        ''' </summary>
        Public Sub RefreshItems()
            ThrowIfDisposed()

            If _browser Is Nothing Then Return

            ' Refresh goes through the browser rather than the controller, and does nothing when
            ' no browser exists.
            _browser.RefreshItems()
            SyncNavigationBarState()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Navigates one level up from the current path.
        ''' </summary>
        Public Sub NavigateUp()
            ThrowIfDisposed()

            If _controller Is Nothing Then Return

            _controller.NavigateUp()
            SyncNavigationBarState()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Navigates to the specified path.
        ''' </summary>
        ''' <param name="path">Target path.</param>
        Public Sub NavigateTo(path As String)
            ThrowIfDisposed()

            If _controller Is Nothing Then Return

            _controller.NavigateTo(If(path, String.Empty))
            SyncNavigationBarState()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Selects the first visible item.
        ''' </summary>
        Public Sub SelectFirst()
            ThrowIfDisposed()

            If _controller Is Nothing Then Return

            ' Selecting does not touch the navigation bar, since the path and history are
            ' unchanged.
            _controller.SelectFirst()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Copies the selected file name into the save file-name box.
        ''' </summary>
        Public Sub UseSelectedFileNameForSave()
            ThrowIfDisposed()

            If _controller Is Nothing Then Return

            _controller.UseSelectedFileNameForSave()
            ' The controller decides the name; the box is then updated from it, because the box
            ' does not follow controller changes on its own.
            SyncFileNameBoxFromController()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

#End Region

#Region " History Navigation "

        Friend Shared Function CreateOpenFile(initialPath As String, filter As String) As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                DRAVOLIOFilePickerOptions.OpenFile("Open File",
                                              If(initialPath, String.Empty),
                                              DRAVOLIOFilePickerOptions.NormalizeFilter(filter),
                                              False,
                                              False,
                                              "",
                                              ""))
        End Function

        Friend Shared Function CreateSaveFile(initialPath As String, filter As String, defaultFileName As String) As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                DRAVOLIOFilePickerOptions.SaveFile("Save File",
                                              If(initialPath, String.Empty),
                                              DRAVOLIOFilePickerOptions.NormalizeFilter(filter),
                                              If(defaultFileName, String.Empty),
                                              True,
                                              False,
                                              "",
                                              ""))
        End Function

        Friend Shared Function CreateTargetsPicker(initialPath As String) As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
                DRAVOLIOFilePickerOptions.TargetsPicker(DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive,
                                                   "Select Targets",
                                                   If(initialPath, String.Empty),
                                                   False,
                                                   False,
                                                   "",
                                                   False,
                                                   ""))
        End Function

        Public Sub GoBack()
            ThrowIfDisposed()
            ' When the controller reports that no move happened, the method returns early, so no
            ' StateChanged is raised and no repaint is requested.
            If _controller Is Nothing OrElse Not _controller.GoBack() Then Return
            SyncNavigationBarState()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        Public Sub GoForward()
            ThrowIfDisposed()
            If _controller Is Nothing OrElse Not _controller.GoForward() Then Return
            SyncNavigationBarState()
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

#End Region

#Region " Rendering "

        Protected Overrides Sub OnAttached()
            SafeInvalidate()
        End Sub

        Protected Overrides Sub OnDetached()
        End Sub

        Protected Overrides Sub Render(canvas As SKCanvas,
                                        ctx As JalriRexContext,
                                        pixelBounds As SKRect)

            If _disposedLocal Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds of one pixel or less are skipped entirely; in that case the layout and shell
            ' result from the previous frame remain in place.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _lastDpi = PixelSnap.SafeDpi(ctx.Dpi)

            ' FilePicker owns a complete floating-surface visual contract.
            ' Draw it immediately inside the physical bounds supplied by the host.
            Dim frameOptions As DRAVOLIOPanelShellDialogOptions =
                DRAVOLIOPanelShellDialogOptions.FilePicker(If(_controller Is Nothing, "File Picker", _controller.DialogTitle))

            ' The shell frame is drawn first, with the controller's dialog title or "File Picker",
            ' together with the current close-button hover and pressed state.
            Dim frameResult As DRAVOLIOPanelShellResult =
                DRAVOLIOPanelShellDialogHost.Draw(canvas, ctx, _lastDpi, pixelBounds, frameOptions, Me._panelShellCloseHover, Me._panelShellClosePressed)

            Me._lastShellResult = frameResult

            ' IMPORTANT:
            ' Child registration must reflect final normalized content bounds.
            ' Layout after the frame geometry is known.
            If frameResult Is Nothing OrElse frameResult.ContentRectPx.IsEmpty Then
                Me._lastShellResult = Nothing
                _layout = Nothing
                Return
            End If

            ' The responsive plan derives a layout scale from the content rectangle and
            ' SizeIntent. LayoutFooterButtons later clamps that scale to the range 0.62 to 1.22.
            Dim responsiveLayoutPlan As DRAVOLIOFilePickerResponsiveLayoutPlan =
                DRAVOLIOFilePickerResponsiveLayoutPlan.Create(ctx, frameResult.ContentRectPx, SizeIntent)
            LayoutChildren(frameResult.ContentRectPx, _lastDpi, responsiveLayoutPlan.LayoutScale)

            ' No child drawing here. VisualTree renders registered child controls.
            ' Only content-shell visuals that are not represented by registered
            ' controller controls are handled through the small content renderer.
            If _layout.ContentRect.IsEmpty Then Return

            ' Only the footer region and the save-mode "file name" label are painted here; both
            ' are drawn on top of the geometry just computed.
            _contentRenderer.DrawFooterRegion(canvas, ctx, _layout, _lastDpi)
            _contentRenderer.DrawSaveFileNameLabel(canvas, ctx, _layout, IsSaveMode, _lastDpi)

        End Sub

        Protected Overrides Function HitTest(ctx As JalriRexContext,
                                             ptPx As SKPoint) As Boolean

            ' Hits cover the picker's full pixel bounds, including the frame, so clicks inside it
            ' do not fall through to content behind it.
            Return Me.GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)

        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' The picker never takes keyboard focus itself; focus is forwarded to a child through
            ' PreferredFocusControl and FocusDefaultInput.
            Return False
        End Function

        Private Sub ConfigureFooterLabel()
            _footerLabel.Name = "FilePickerFooterLabel"
            _footerLabel.TextStyle = DRAVOLIOTypography.DRAVOLIOTextStyle.Body
            _footerLabel.TextRole = DRAVOLIOLabelTextRole.Muted
            _footerLabel.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Right
        End Sub

#End Region

#Region " Options Runtime Services "

        Private ReadOnly Property CurrentOptions As DRAVOLIOFilePickerOptions
            Get
                ' The default options returned here are a new object each time, so changes made to
                ' them are lost.
                If _controller Is Nothing OrElse _controller.Options Is Nothing Then
                    Return New DRAVOLIOFilePickerOptions()
                End If

                Return _controller.Options
            End Get
        End Property

        Private Function GetOptionsSnapshot() As DRAVOLIOFilePickerOptions
            ' A clone is returned so that UpdateOptions can mutate it without altering the options
            ' held by the controller that is about to be replaced.
            Return DRAVOLIOFilePickerOptions.SafeClone(CurrentOptions)
        End Function

        Private Sub UpdateOptions(mutator As Action(Of DRAVOLIOFilePickerOptions),
                                     fullRebuild As Boolean,
                                     keepPath As Boolean)
            If mutator Is Nothing Then Return

            ' Flow: snapshot, mutate, normalize, then rebuild. Normalize runs after every mutator,
            ' even when the mutator already called it.
            Dim options As DRAVOLIOFilePickerOptions = GetOptionsSnapshot()
            mutator(options)
            options.Normalize()

            RebuildWithOptions(options, fullRebuild, keepPath)
        End Sub

        Private Sub CreateController(options As DRAVOLIOFilePickerOptions)
            CreateController(options, Nothing)
        End Sub

        Private Sub CreateController(options As DRAVOLIOFilePickerOptions,
                                     provider As IFileSystemProvider)
            ' The options are cloned once more, so the controller owns an object that no caller
            ' keeps a reference to.
            _controller = New FilePickerController(DRAVOLIOFilePickerOptions.SafeClone(options), provider)
            _browser = _controller.Browser

            If _browser IsNot Nothing Then
                _browser.Name = "FilePickerBrowser"
                ' The browser is registered as a child here and unregistered in DestroyController,
                ' so each controller's browser appears in the visual tree exactly while that
                ' controller exists.
                RegisterChild(_browser)
            End If

            ' The file-name box is created before WireEvents, which hooks its TextChanged. The
            ' initial text assignment therefore runs before the handler is attached.
            CreateOrDestroyFileNameBox()
            BuildButtons()
            WireEvents()

            SyncNavigationBarState()

            SafeInvalidate()
        End Sub

        Private Sub RebuildWithOptions(options As DRAVOLIOFilePickerOptions,
                                       fullRebuild As Boolean,
                                       keepPath As Boolean)
            If _disposedLocal Then Return

            Dim keepPathValue As String = String.Empty
            Dim keepSelectionName As String = String.Empty

            ' The folder and selected name are captured before DestroyController, which clears
            ' both the controller and the browser.
            If keepPath AndAlso _controller IsNot Nothing Then
                keepPathValue = _controller.CurrentPath

                If _controller.SelectedItem IsNot Nothing Then
                    keepSelectionName = _controller.SelectedItem.Name
                End If
            End If

            DestroyController()
            CreateController(options)

            ' The path is restored from the old folder if there was one, else from the new
            ' options' InitialPath, else the roots are loaded. For example, with C:\Work open and
            ' a filter change, C:\Work stays open.
            If keepPath AndAlso _browser IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(keepPathValue) Then
                    _browser.CurrentPath = keepPathValue
                ElseIf Not String.IsNullOrWhiteSpace(options.InitialPath) Then
                    _browser.CurrentPath = options.InitialPath
                Else
                    _browser.LoadRoots()
                End If
            End If

            ' CreateController already built the buttons. A full rebuild builds them again here,
            ' after the path has been restored, so their text and enabled state match the new
            ' listing.
            If fullRebuild Then
                BuildButtons()
            End If

            SyncFileNameBoxFromController()
            ' The selection is restored by name rather than by object, because the rebuilt browser
            ' holds new entry instances.
            RestoreSelectionByName(keepSelectionName)

            SyncNavigationBarState()

            RaiseStateChanged()
            ' Rebuilds can add or remove the file-name box and change the mode, so the host is
            ' asked to remeasure.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilePickerControl.RebuildWithOptions")
            SafeInvalidate()
        End Sub

        Private Sub RestoreSelectionByName(name As String)
            If String.IsNullOrWhiteSpace(name) Then Return
            If _browser Is Nothing Then Return

            For i As Integer = 0 To _browser.Items.Count - 1
                Dim entry As FileSystemEntry = _browser.Items(i)

                If entry IsNot Nothing AndAlso
                   String.Equals(entry.Name, name, StringComparison.CurrentCultureIgnoreCase) Then

                    _browser.SelectIndex(i)
                    _browser.EnsureVisible(i)
                    Exit For
                End If
            Next
        End Sub

        Private Sub DestroyController()
            ' Handlers are unhooked before anything is disposed, so events fired while the
            ' controller is being disposed cannot reach this picker.
            UnwireEvents()
            RemoveFileNameBox()

            If _browser IsNot Nothing Then
                Try
                    UnregisterChild(_browser)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            If _controller IsNot Nothing Then
                Try
                    _controller.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            ' Both fields are cleared together, so later code never sees a browser without its
            ' controller.
            _controller = Nothing
            _browser = Nothing
        End Sub

#End Region

#Region " UI Construction "

        Private Sub ConfigureButtons()
            _primaryButton.Name = "FilePickerPrimaryButton"
            _primaryButton.Personality = DRAVOLIOButtonPersonality.DRAVOLIO
            _primaryButton.Intent = DRAVOLIOButtonIntent.Default
            ' Neither button is marked as the default button, so which action follows from the
            ' Enter key is not decided by these flags.
            _primaryButton.IsDefaultButton = False

            _cancelButton.Name = "FilePickerCancelButton"
            _cancelButton.Personality = DRAVOLIOButtonPersonality.DRAVOLIO
            _cancelButton.Intent = DRAVOLIOButtonIntent.Default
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
            ' At this point no controller exists, so the bar starts with an empty path and Up,
            ' Back and Forward disabled.
            SyncNavigationBarState()
        End Sub

        Private Sub RegisterPermanentChildren()
            RegisterChild(_navigationBar)
            RegisterChild(_primaryButton)
            RegisterChild(_cancelButton)
            RegisterChild(_footerLabel)
        End Sub

        Private Sub CreateOrDestroyFileNameBox()
            If _controller Is Nothing Then
                RemoveFileNameBox()
                Return
            End If

            ' Save mode gets a box filled from the controller's SaveFileName; any other mode
            ' removes an existing box.
            If _controller.IsSaveMode Then
                If _fileNameBox Is Nothing Then
                    _fileNameBox = New DRAVOLIOTextBox With {
                        .Name = "FilePickerFileNameTextBox",
                        .Placeholder = "File name"
                    }

                    RegisterChild(_fileNameBox)
                    ' Adding the box changes the content that has to fit, so the host is asked to
                    ' remeasure.
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilePickerControl.FileNameBoxCreated")
                End If

                _fileNameBox.Text = _controller.SaveFileName
                _fileNameBox.Visible = True
            Else
                RemoveFileNameBox()
            End If
        End Sub

        Private Sub RemoveFileNameBox()
            If _fileNameBox IsNot Nothing Then
                Try
                    ' The handler is detached before the box is unregistered and disposed, so a
                    ' late TextChanged cannot reach a torn-down controller. Each step swallows its
                    ' own failure so that later steps still run.
                    RemoveHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                End Try

                Try
                    UnregisterChild(_fileNameBox)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                End Try

                Try
                    _fileNameBox.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                End Try

                _fileNameBox = Nothing
                ' Removal also asks for remeasurement, matching the request made when the box is
                ' created.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilePickerControl.FileNameBoxRemoved")
            End If
        End Sub

        Private Sub WireEvents()
            If _controller IsNot Nothing Then
                AddHandler _controller.Accepted, AddressOf OnPickerAccepted
                AddHandler _controller.Cancelled, AddressOf OnPickerCancelled
                AddHandler _controller.StateChanged, AddressOf OnPickerStateChanged

                ' Browser and text-box handlers are hooked only when those objects exist;
                ' UnwireEvents mirrors these checks when removing them.
                If _browser IsNot Nothing Then
                    AddHandler _browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
                    AddHandler _browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
                    AddHandler _browser.ItemsChanged, AddressOf OnBrowserItemsChanged
                    AddHandler _browser.ItemContextMenuRequested, AddressOf OnBrowserItemContextMenuRequested
                    AddHandler _browser.EmptySpaceContextMenuRequested, AddressOf OnBrowserEmptySpaceContextMenuRequested
                    AddHandler _browser.InlineRenameCommitted, AddressOf OnBrowserInlineRenameCommitted
                End If

                If _fileNameBox IsNot Nothing Then
                    AddHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
                End If
            End If
        End Sub

        Private Sub UnwireEvents()
            If _controller IsNot Nothing Then
                ' Each RemoveHandler has its own Try, so one failure does not leave the remaining
                ' handlers attached.
                Try
                    RemoveHandler _controller.Accepted, AddressOf OnPickerAccepted
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _controller.Cancelled, AddressOf OnPickerCancelled
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _controller.StateChanged, AddressOf OnPickerStateChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            If _browser IsNot Nothing Then
                Try
                    RemoveHandler _browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _browser.ItemsChanged, AddressOf OnBrowserItemsChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _browser.ItemContextMenuRequested, AddressOf OnBrowserItemContextMenuRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _browser.EmptySpaceContextMenuRequested, AddressOf OnBrowserEmptySpaceContextMenuRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _browser.InlineRenameCommitted, AddressOf OnBrowserInlineRenameCommitted
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            If _fileNameBox IsNot Nothing Then
                Try
                    RemoveHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If
        End Sub

        Private Sub BuildButtons()
            ' The primary button takes its text and enabled state from the controller. Without a
            ' controller it reads "OK" and is disabled, while Cancel always stays enabled.
            _primaryButton.Text = If(_controller IsNot Nothing, _controller.PrimaryButtonText, "OK")
            _primaryButton.Enabled = If(_controller IsNot Nothing, _controller.CanAccept, False)

            _cancelButton.Text = "Cancel"
            _cancelButton.Enabled = True

            _footerLabel.Text = If(CurrentOptions.FooterText, String.Empty)
            ' The footer label is hidden when the footer text is blank, so no empty label takes
            ' part in hit-testing.
            _footerLabel.Visible = Not String.IsNullOrWhiteSpace(_footerLabel.Text)
            _footerLabel.Enabled = Me.Enabled
        End Sub

        Private Sub SyncNavigationBarState()
            Dim pathText As String = If(_controller IsNot Nothing, _controller.CurrentPath, String.Empty)

            _navigationBar.PathText = pathText
            ' Up is offered whenever there is a non-blank path. Whether that path has a parent is
            ' left to the controller's NavigateUp.
            _navigationBar.CanGoUp = Not String.IsNullOrWhiteSpace(pathText)
            _navigationBar.CanGoBack = If(_controller IsNot Nothing, _controller.CanGoBack, False)
            _navigationBar.CanGoForward = If(_controller IsNot Nothing, _controller.CanGoForward, False)
            _navigationBar.CanRefresh = True
        End Sub

        Private Sub SyncControllerSaveFileNameFromTextBox()
            ' Only in save mode, and only when the box exists; otherwise the controller's
            ' SaveFileName is left unchanged.
            If _controller IsNot Nothing AndAlso _controller.IsSaveMode AndAlso _fileNameBox IsNot Nothing Then
                _controller.SaveFileName = _fileNameBox.Text
            End If
        End Sub

        Private Sub SyncFileNameBoxFromController()
            If _controller IsNot Nothing AndAlso _fileNameBox IsNot Nothing Then
                Dim saveName As String = _controller.SaveFileName

                ' The box is assigned only when its text differs from the controller's value.
                If Not String.Equals(_fileNameBox.Text, saveName, StringComparison.Ordinal) Then
                    _fileNameBox.Text = saveName
                End If
            End If
        End Sub

#End Region

#Region " Event Handlers "

        Private Sub OnPrimaryButtonClick(sender As Object, e As EventArgs)
            If _disposedLocal OrElse _controller Is Nothing Then Return

            ' The typed name is copied into the controller before accepting, as in
            ' AcceptSelection, but this path does not throw after disposal.
            SyncControllerSaveFileNameFromTextBox()
            _controller.AcceptSelection()
        End Sub

        Private Sub OnCancelButtonClick(sender As Object, e As EventArgs)
            If _disposedLocal OrElse _controller Is Nothing Then Return

            _controller.CancelSelection()
        End Sub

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
        ''' Relays the controller's result to the picker's subscribers, including the fluent
        ''' wrappers that post their callbacks.
        ''' </summary>
        Private Sub OnPickerAccepted(sender As Object, e As DRAVOLIOFilePickerResultEventArgs)
            If _disposedLocal Then Return

            RaiseEvent Accepted(Me, e)
            RaiseStateChanged()
        End Sub

        Private Sub OnPickerCancelled(sender As Object, e As EventArgs)
            If _disposedLocal Then Return

            RaiseEvent Cancelled(Me, EventArgs.Empty)
            RaiseStateChanged()
        End Sub

        Private Sub OnPickerStateChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then Return

            ' A controller state change can alter the save name, CanAccept and history, so the
            ' box, buttons and navigation bar are all resynced.
            SyncFileNameBoxFromController()
            BuildButtons()
            SyncNavigationBarState()

            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        Private Sub OnBrowserCurrentPathChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then Return

            ' Only the navigation bar depends on the path, so it is the only part resynced before
            ' CurrentPathChanged is raised.
            SyncNavigationBarState()

            RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        Private Sub OnBrowserSelectionChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then Return

            ' Selection can change the save name and whether accepting is allowed, so the box and
            ' buttons are resynced before SelectionChanged is raised.
            SyncFileNameBoxFromController()
            BuildButtons()

            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        Private Sub OnBrowserItemsChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then Return

            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        Private Sub OnBrowserItemContextMenuRequested(sender As Object,
                                                      e As DRAVOLIOFilePickerItemContextMenuRequestedEventArgs)
            ' Requests without an entry are dropped; empty-space requests, which have no entry,
            ' arrive through a separate event.
            If _disposedLocal OrElse e Is Nothing OrElse e.Entry Is Nothing Then Return

            RaiseEvent ItemContextMenuRequested(Me, e)
        End Sub

        Private Sub OnBrowserEmptySpaceContextMenuRequested(sender As Object,
                                                            e As DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs)
            If _disposedLocal OrElse e Is Nothing Then Return

            RaiseEvent EmptySpaceContextMenuRequested(Me, e)
        End Sub

        Private Sub OnBrowserInlineRenameCommitted(sender As Object,
                                                   e As DRAVOLIOFilePickerInlineRenameCommittedEventArgs)
            If _disposedLocal OrElse e Is Nothing OrElse e.Entry Is Nothing Then Return

            Dim errorMessage As String = String.Empty

            ' The rename runs on disk synchronously. On failure, Cancel and ErrorMessage are set
            ' on the browser's event arguments, and InlineRenameFailed carries the same entry,
            ' text and message.
            If Not TryRenameEntry(e.Entry, e.NewText, errorMessage) Then
                e.Cancel = True
                e.ErrorMessage = If(String.IsNullOrWhiteSpace(errorMessage), "Rename failed.", errorMessage)

                RaiseEvent InlineRenameFailed(Me,
                                              New DRAVOLIOFilePickerInlineRenameFailedEventArgs(e.Entry,
                                                                                           e.NewText,
                                                                                           e.ErrorMessage))
            End If
        End Sub

        Private Sub OnFileNameTextChanged(sender As Object, e As EventArgs)
            If _disposedLocal OrElse _controller Is Nothing OrElse _fileNameBox Is Nothing Then Return

            ' Each edit updates the controller and the primary button's enabled state, and asks
            ' the host to remeasure.
            _controller.SaveFileName = _fileNameBox.Text
            BuildButtons()

            RaiseStateChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilePickerControl.FileNameTextChanged")
            SafeInvalidate()
        End Sub

#End Region

#Region " Layout "

        Private Sub RaiseStateChanged()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub LayoutChildren(boundsPx As SKRect,
                                   dpi As Single,
                                   Optional layoutScale As Single = 1.0F)

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            ' Pixel rectangles for every region come from the layout builder, which is told
            ' whether save mode is active so it can reserve the file-name row.
            _layout = DRAVOLIOFilePickerLayoutBuilder.Build(boundsPx,
                                                       safeDpi,
                                                       Me.IsSaveMode,
                                                       layoutScale)

            ' Each region rectangle is in pixels and is divided by the DPI inside
            ' ApplyChildLogicalBounds, because children take logical bounds.
            SetControlLogicalBounds(_navigationBar, _layout.NavigationBarRect, safeDpi)

            If _browser IsNot Nothing Then
                SetControlLogicalBounds(_browser, _layout.BrowserRect, safeDpi)
            End If

            LayoutFooterButtons(_layout.ButtonsBarRect, safeDpi, layoutScale)
            SetControlLogicalBounds(_footerLabel, _layout.FooterLabelRect, safeDpi)

            If _fileNameBox IsNot Nothing Then
                ' Keep the control registered and performing normal layout.
                ' DRAVOLIOTextBox.Visible=False would also remove it from the render,
                ' hit-test and focus/key dispatch traversal.
                _fileNameBox.Visible = Me.IsSaveMode
                SetControlLogicalBounds(_fileNameBox, _layout.FileNameBoxRect, safeDpi)
            End If

        End Sub

        Private Sub LayoutFooterButtons(buttonsAreaPx As SKRect,
                                        dpi As Single,
                                        Optional layoutScale As Single = 1.0F)
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            ' The scale is the DPI times the layout scale clamped to 0.62..1.22. For example, DPI
            ' 2.0 with a plan scale of 1.5 gives 2.0 × 1.22 = 2.44.
            Dim uiScale As Single = safeDpi * Math.Max(0.62F, Math.Min(1.22F, layoutScale))
            Dim pad As Single = FilePickerTokens.FooterButtonOuterInsetX * uiScale
            Dim gap As Single = FilePickerTokens.FooterButtonGap * uiScale
            Dim btnH As Single = FilePickerTokens.FooterButtonHeight * uiScale
            Dim btnW As Single = FilePickerTokens.FooterButtonWidth * uiScale
            Dim startX As Single = buttonsAreaPx.Left + pad
            Dim endX As Single = buttonsAreaPx.Right - pad
            Dim availableW As Single = Math.Max(1.0F, endX - startX)

            ' The button height never exceeds the bar height.
            If btnH > buttonsAreaPx.Height Then btnH = buttonsAreaPx.Height

            ' If two buttons and the gap do not fit, the width is split. For instance, with 150 px
            ' available and an 8 px gap, two 100 px buttons need 208 px, so each becomes (150 - 8)
            ' / 2 = 71 px, with 1 px as the minimum.
            If (btnW * 2.0F) + gap > availableW Then
                btnW = (availableW - gap) / 2.0F
                If btnW < 1.0F Then btnW = 1.0F
            End If

            ' The buttons are packed from the left edge, primary first and cancel after the gap,
            ' and both are centred vertically in the bar.
            Dim primaryX As Single = startX
            Dim primaryY As Single = buttonsAreaPx.MidY - (btnH / 2.0F)

            Dim primaryRect As New SKRect(primaryX, primaryY, primaryX + btnW, primaryY + btnH)
            Dim cancelRect As New SKRect(primaryRect.Right + gap, primaryY, primaryRect.Right + gap + btnW, primaryY + btnH)

            SetControlLogicalBounds(_primaryButton, primaryRect, safeDpi)
            SetControlLogicalBounds(_cancelButton, cancelRect, safeDpi)

        End Sub

        Private Sub SetControlLogicalBounds(ctrl As DRAVOLIOControlBase,
                                            rectPx As SKRect,
                                            dpi As Single)
            ApplyChildLogicalBounds(ctrl, rectPx, dpi)
        End Sub

        Private Sub ApplyChildLogicalBounds(ctrl As DRAVOLIOControlBase,
                                            rectPx As SKRect,
                                            dpi As Single)
            If ctrl Is Nothing Then Return

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            ' If a child has no assigned bounds yet, keep it registered but give it
            ' an empty rect instead of retaining stale/zero bounds from construction.
            If rectPx.IsEmpty OrElse rectPx.Width <= 0.0F OrElse rectPx.Height <= 0.0F Then
                ctrl.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            ' Pixels are divided by the DPI to get logical units. At DPI 1.5, the rect (150, 300,
            ' 450, 360) becomes (100, 200, 300, 240).
            ctrl.SetLocalLayoutBoundsInternal(New SKRect(rectPx.Left / safeDpi,
                                                         rectPx.Top / safeDpi,
                                                         rectPx.Right / safeDpi,
                                                         rectPx.Bottom / safeDpi))
        End Sub

#End Region

#Region " Helpers "

        Private Sub ThrowIfDisposed()
            If _disposedLocal Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOFilePickerControl))
            End If
        End Sub


        Private Sub SafeInvalidate()
            Try
                ' Repaint failures are swallowed, because this is called from many event handlers
                ' that must not throw.
                InvalidateVisual()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try
        End Sub

        Private Shared Sub PostFluentCallback(action As Action)
            If action Is Nothing Then Return

            ' With a synchronization context the action is posted and runs after the current event
            ' finishes. Without one it runs inline. In both cases exceptions from the action are
            ' swallowed.
            Dim ctx As SynchronizationContext = SynchronizationContext.Current

            If ctx IsNot Nothing Then
                ctx.Post(Sub(state)
                             Try
                                 action()
                             Catch ex As Exception
                                 DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                             End Try
                         End Sub,
                         Nothing)
            Else
                Try
                    action()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                End Try
            End If
        End Sub

#End Region

#Region " Lifetime "

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso Not _disposedLocal Then
                ' The flag is set before any teardown, so handlers and posted callbacks that run
                ' during or after disposal return early.
                _disposedLocal = True

                ' The controller-owned parts go first: event handlers, the file-name box and the
                ' browser. The permanent children are then unhooked, unregistered and disposed.
                DestroyController()

                Try
                    RemoveHandler _primaryButton.Click, AddressOf OnPrimaryButtonClick
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _cancelButton.Click, AddressOf OnCancelButtonClick
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _navigationBar.UpRequested, AddressOf OnNavigationUpRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _navigationBar.RefreshRequested, AddressOf OnNavigationRefreshRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _navigationBar.BackRequested, AddressOf OnNavigationBackRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _navigationBar.ForwardRequested, AddressOf OnNavigationForwardRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    UnregisterChild(_navigationBar)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    UnregisterChild(_primaryButton)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    UnregisterChild(_cancelButton)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    UnregisterChild(_footerLabel)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    _primaryButton.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    _cancelButton.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    _navigationBar.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    _footerLabel.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    _contentRenderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            ' The base Dispose always runs, even on a repeated call or when disposing is False.
            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class

End Namespace
