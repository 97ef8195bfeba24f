' Builds float requests that host a file picker control on a Skia root host, and wires the
' picker's events to the float's session. CreateRequest does all the work: it wraps the picker in
' float content, hooks up its events through WirePickerToSession, then sets the request bounds
' from the host viewport. OpenFile, SaveFile and the Pick* helpers each choose an options factory
' and fixed defaults. The float handle exists only after the float opens, so OnOpened fills a
' captured variable. Later picker events read it to place overwrite prompts, context menus and
' rename warnings under the picker float.
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.FileSystem
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime

    ''' <summary>
    ''' 文件選擇器 Float 請求建立器。
    ''' </summary>
    ''' <remarks>
    ''' Builder 只負責把 FilePicker control 包進 Float request。
    ''' 是否 busy、animation、layer 由 Core / Session / render plan 管，不在這裡假設。
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOFilePickerFloatRequestBuilder

        ''' <summary>
        ''' Every picker request uses this same FloatKey. Separate picker floats are told apart only
        ''' by their OwnerKey.
        ''' </summary>
        Private Const DefaultOwnerKeyPrefix As String = "DRAVOLIO.FilePicker"

        ''' <summary>
        ''' The constructor is private and every member is Shared, so the class is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' 建立文件選擇器 Float request。
        ''' </summary>
        ''' <param name="rootHost">root host。</param>
        ''' <param name="options">文件選擇器 options。</param>
        ''' <param name="ownerKey">Float owner key。</param>
        ''' <param name="initialBoundsPx">初始 Float bounds；為空時由 root host viewport 計算。</param>
        ''' <param name="showPolicy">显示策略。</param>
        ''' <param name="shield">置顶遮罩配置。</param>
        ''' <param name="onOpened">Float 打开回调。</param>
        ''' <param name="onClosed">Float 关闭回调。</param>
        ''' <returns>Float request。</returns>
        Friend Shared Function CreateRequest(rootHost As DRAVOLIOSkiaRootHost,
                                             options As DRAVOLIOFilePickerOptions,
                                             ownerKey As String,
                                             Optional initialBoundsPx As SKRect = Nothing,
                                             Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                             Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                             Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                             Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' Both checks run before anything is built, so bad input never creates a picker or
            ' subscribes its events.
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' The key is trimmed wherever it is used, so "  docs " becomes "docs". The nested
            ' floats then use keys such as "docs.ItemContextMenu".
            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("FilePicker Float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            ' options is not null-checked here. Only SafeClone receives the raw argument, and the
            ' picker is built from what SafeClone returns.
            Dim safeOptions = DRAVOLIOFilePickerOptions.SafeClone(options)
            Dim picker = New DRAVOLIOFilePickerControl(safeOptions)
            ' The content gets the host's theme core and a callback to RequestInvalidate, so
            ' changes inside the float can ask the host to repaint.
            Dim content = New DRAVOLIOFloatControlsContent("DRAVOLIOFilePickerFloatContent",
                                                      rootHost.ThemeHostCore,
                                                      New Action(AddressOf rootHost.RequestInvalidate))
            content.Add(picker)
            ' The picker needs pointer, keyboard and text input for browsing and typing names.
            ' Escape closes the float, while a click outside is absorbed instead of closing it or
            ' reaching the controls underneath.
            content.AcceptsPointerInput = True
            content.AcceptsKeyboardInput = True
            content.AcceptsTextInput = True
            content.CloseOnEscape = True
            content.CloseOnOutsidePointer = False
            content.SwallowOutsidePointer = True

            ' handle stays Nothing until OnOpened runs. The lambda captures the variable itself
            ' rather than its current value, so each event handler reads the live handle at the
            ' moment it fires. Events that fire before the float opens see Nothing.
            Dim handle As DRAVOLIOFloatHandle = Nothing
            ' Events are wired before the request exists. The handlers reach the session only
            ' later, through content.Session, at the moment each event fires.
            WirePickerToSession(rootHost, ownerKey.Trim(), picker, content, Function() handle)

            ' A caller that passes no shield gets DRAVOLIOFloatShieldOptions.None.
            Dim request As New DRAVOLIOFloatRequest With {
                .FloatKey = DefaultOwnerKeyPrefix,
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = If(shield IsNot Nothing, shield, DRAVOLIOFloatShieldOptions.None),
                .OnOpened = Sub(openedHandle)
                                ' The handle is stored before the caller's callback runs, so
                                ' picker events raised from inside onOpened already see a parent
                                ' handle.
                                handle = openedHandle
                                onOpened?.Invoke(openedHandle)
                            End Sub,
                .OnClosed = onClosed
            }

            ' AvailableBoundsPx is set only when the viewport passes IsUsableRect. Otherwise the
            ' request keeps whatever default it was given.
            Dim viewport = rootHost.GetSurfaceViewportPx()
            If IsUsableRect(viewport) Then
                request.AvailableBoundsPx = viewport
            End If

            ' The default initialBoundsPx is an all-zero SKRect, which is empty and so fails
            ' IsUsableRect. Omitting the argument therefore always leads to the centered default
            ' bounds.
            If IsUsableRect(initialBoundsPx) Then
                request.InitialBoundsPx = initialBoundsPx
            Else
                request.InitialBoundsPx = CreateDefaultCenteredBoundsPx(rootHost,
                                                                        viewport,
                                                                        picker)
            End If

            Return request
        End Function

        ''' <summary>
        ''' 建立選擇單一文件的 Float request。
        ''' </summary>
        ''' <param name="rootHost">root host。</param>
        ''' <param name="ownerKey">Float owner key。</param>
        ''' <param name="title">標題。</param>
        ''' <param name="initialPath">初始路徑。</param>
        ''' <param name="filter">文件過濾器。</param>
        ''' <param name="showHidden">是否顯示隱藏文件或隐藏目录。</param>
        ''' <param name="allowMultiSelect">是否允許多選。</param>
        ''' <returns>Float request。</returns>
        Friend Shared Function OpenFile(rootHost As DRAVOLIOSkiaRootHost,
                                        ownerKey As String,
                                        Optional title As String = "Open File",
                                        Optional initialPath As String = "",
                                        Optional filter As String = "*.*",
                                        Optional showHidden As Boolean = False,
                                        Optional allowMultiSelect As Boolean = False,
                                        Optional footerText As String = "",
                                        Optional primaryButtonText As String = "",
                                        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' All the shortcut builders below pass Nothing for the initial bounds, always use
            ' CloseSameOwnerThenShow and always use no shield. Callers who need other values must
            ' call CreateRequest directly.
            Return CreateRequest(rootHost,
                                 DRAVOLIOFilePickerOptions.OpenFile(title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' 建立儲存文件的 Float request。
        ''' </summary>
        ''' <param name="rootHost">root host。</param>
        ''' <param name="ownerKey">Float owner key。</param>
        ''' <param name="title">標題。</param>
        ''' <param name="initialPath">初始路徑。</param>
        ''' <param name="filter">文件過濾器。</param>
        ''' <param name="fileName">預設文件名。</param>
        ''' <param name="confirmOverwrite">覆寫時是否確認。</param>
        ''' <param name="showHidden">是否顯示隱藏文件或隐藏目录。</param>
        ''' <returns>Float request。</returns>
        Friend Shared Function SaveFile(rootHost As DRAVOLIOSkiaRootHost,
                                        ownerKey As String,
                                        Optional title As String = "Save File",
                                        Optional initialPath As String = "",
                                        Optional filter As String = "*.*",
                                        Optional fileName As String = "",
                                        Optional confirmOverwrite As Boolean = True,
                                        Optional showHidden As Boolean = False,
                                        Optional primaryButtonText As String = "",
                                        Optional footerText As String = "",
                                        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' SaveFile takes primaryButtonText before footerText, while OpenFile takes footerText
            ' first. Positional callers must follow each method's own order.
            Return CreateRequest(rootHost,
                                 DRAVOLIOFilePickerOptions.SaveFile(title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' 建立選擇文件夾的 Float request。
        ''' </summary>
        Friend Shared Function PickFolder(rootHost As DRAVOLIOSkiaRootHost,
                                          ownerKey As String,
                                          Optional title As String = "Select Folder",
                                          Optional initialPath As String = "",
                                          Optional showHidden As Boolean = False,
                                          Optional primaryButtonText As String = "",
                                          Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                          Optional footerText As String = "",
                                          Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                          Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' Only the options factory differs from the other helpers.
            ' acceptCurrentPathWhenNoSelection is passed straight through to FolderPicker.
            Return CreateRequest(rootHost,
                                 DRAVOLIOFilePickerOptions.FolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' 建立共用目標選擇的 Float request。
        ''' </summary>
        Friend Shared Function PickTargets(rootHost As DRAVOLIOSkiaRootHost,
                                           ownerKey As String,
                                           targetKinds As DRAVOLIOFileSystemSelectionKinds,
                                           Optional title As String = "Select Targets",
                                           Optional initialPath As String = "",
                                           Optional showHidden As Boolean = False,
                                           Optional allowMultiSelect As Boolean = False,
                                           Optional primaryButtonText As String = "",
                                           Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                           Optional footerText As String = "",
                                           Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                           Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' targetKinds is the only required argument beyond the host and owner key. It decides
            ' what kinds of entries TargetsPicker allows.
            Return CreateRequest(rootHost,
                                 DRAVOLIOFilePickerOptions.TargetsPicker(targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' 建立選擇磁碟機的 Float request。
        ''' </summary>
        Friend Shared Function PickDrive(rootHost As DRAVOLIOSkiaRootHost,
                                         ownerKey As String,
                                         Optional title As String = "Select Drive",
                                         Optional initialPath As String = "",
                                         Optional showHidden As Boolean = False,
                                         Optional allowMultiSelect As Boolean = False,
                                         Optional primaryButtonText As String = "",
                                         Optional footerText As String = "",
                                         Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                         Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' Unlike the folder helpers, this one has no acceptCurrentPathWhenNoSelection argument
            ' to pass to DrivePicker.
            Return CreateRequest(rootHost,
                                 DRAVOLIOFilePickerOptions.DrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' 建立批次選擇資料夾的 Float request。
        ''' </summary>
        Friend Shared Function PickFolders(rootHost As DRAVOLIOSkiaRootHost,
                                           ownerKey As String,
                                           Optional title As String = "Select Folders",
                                           Optional initialPath As String = "",
                                           Optional showHidden As Boolean = False,
                                           Optional primaryButtonText As String = "",
                                           Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                           Optional footerText As String = "",
                                           Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                           Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' This is the same call shape as PickFolder, but it goes through MultiFolderPicker, so
            ' no allowMultiSelect argument is exposed.
            Return CreateRequest(rootHost,
                                 DRAVOLIOFilePickerOptions.MultiFolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' 建立資料夾與磁碟機混合選擇的 Float request。
        ''' </summary>
        Friend Shared Function PickFolderOrDrive(rootHost As DRAVOLIOSkiaRootHost,
                                                 ownerKey As String,
                                                 Optional title As String = "Select Targets",
                                                 Optional initialPath As String = "",
                                                 Optional showHidden As Boolean = False,
                                                 Optional allowMultiSelect As Boolean = True,
                                                 Optional primaryButtonText As String = "",
                                                 Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                                 Optional footerText As String = "",
                                                 Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                                 Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' Here allowMultiSelect defaults to True, unlike the other helpers, where it defaults
            ' to False.
            Return CreateRequest(rootHost,
                                 DRAVOLIOFilePickerOptions.FolderAndDrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' Subscribes to five picker events: Accepted, Cancelled, the two context-menu requests,
        ''' and InlineRenameFailed. Each nested float gets a key derived from ownerKey plus a
        ''' suffix, so it never shares the picker's own owner key. getParentHandle may be Nothing,
        ''' in which case every nested float is shown without a parent.
        ''' </summary>
        Private Shared Sub WirePickerToSession(rootHost As DRAVOLIOSkiaRootHost,
                                               ownerKey As String,
                                               picker As DRAVOLIOFilePickerControl,
                                               content As DRAVOLIOFloatControlsContent,
                                               getParentHandle As Func(Of DRAVOLIOFloatHandle))

            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If picker Is Nothing Then
                Throw New ArgumentNullException(NameOf(picker))
            End If

            If content Is Nothing Then
                Throw New ArgumentNullException(NameOf(content))
            End If

            AddHandler picker.Accepted,
                Sub(sender, e)
                    ' An acceptance with no args or no result is ignored, and the picker float
                    ' stays open.
                    If e Is Nothing OrElse e.Result Is Nothing Then
                        Return
                    End If

                    ' The session is read at event time. If the content has no session, the
                    ' acceptance is dropped without any error.
                    Dim session = content.Session
                    If session IsNot Nothing Then
                        ' A save onto an existing file asks first when ConfirmOverwrite is on.
                        If picker.IsSaveMode AndAlso picker.ConfirmOverwrite AndAlso System.IO.File.Exists(e.Result.SelectedPath) Then
                            ' Acceptance waits for the Yes answer. The onYes lambda captures this
                            ' session and this e.Result, so a later selection in the picker cannot
                            ' change what gets accepted.
                            ShowOverwriteConfirmation(rootHost,
                                                      ownerKey & ".Overwrite.Confirm",
                                                      e.Result.SelectedPath,
                                                      ResolveParentHandle(getParentHandle),
                                                      Sub() session.Accept(e.Result))
                        Else
                            ' The prompt is skipped when the target file does not exist, when the
                            ' picker is not in save mode, or when ConfirmOverwrite is off.
                            session.Accept(e.Result)
                        End If
                    End If
                End Sub

            AddHandler picker.Cancelled,
                Sub(sender, e)
                    Dim session = content.Session
                    If session IsNot Nothing Then
                        ' As with Accepted, a cancel with no session does nothing.
                        session.Cancel()
                    End If
                End Sub

            AddHandler picker.ItemContextMenuRequested,
                Sub(sender, e)
                    ' A menu request with no entry shows no menu.
                    If e Is Nothing OrElse e.Entry Is Nothing Then
                        Return
                    End If

                    Dim parentHandle = ResolveParentHandle(getParentHandle)
                    ' The rename choice is kept here and not acted on at once. The menu's closed
                    ' callback consumes it, so the rename starts only after the menu float has
                    ' gone.
                    Dim pendingRenameEntry As FileSystemEntry = Nothing
                    Dim request = DRAVOLIOFilePickerContextMenuFloatRequestBuilder.CreateItemRequest(rootHost,
                                                                                                ownerKey & ".ItemContextMenu",
                                                                                                e.Entry,
                                                                                                e.AnchorRectPx,
                                                                                                parentHandle,
                                                                                                Sub(commandId, entry)
                                                                                                    ' A Nothing command id becomes an empty string and
                                                                                                    ' is then trimmed. The match is ordinal and
                                                                                                    ' case-sensitive: " filePicker.rename " counts as
                                                                                                    ' rename, but "FilePicker.Rename" is passed to
                                                                                                    ' ExecuteItemContextMenuCommand.
                                                                                                    Dim normalizedCommandId = If(commandId, String.Empty).Trim()
                                                                                                    If String.Equals(normalizedCommandId, "filePicker.rename", StringComparison.Ordinal) Then
                                                                                                        pendingRenameEntry = entry
                                                                                                        Return
                                                                                                    End If

                                                                                                    picker.ExecuteItemContextMenuCommand(normalizedCommandId, entry)
                                                                                                End Sub,
                                                                                                Sub(closedArgs)
                                                                                                    ' The pending entry is cleared before use, so one
                                                                                                    ' menu close starts at most one rename. A menu
                                                                                                    ' closed without choosing rename does nothing.
                                                                                                    Dim renameEntry = pendingRenameEntry
                                                                                                    pendingRenameEntry = Nothing
                                                                                                    If renameEntry IsNot Nothing Then
                                                                                                        picker.BeginInlineRenameEntry(renameEntry)
                                                                                                    End If
                                                                                                End Sub)
                    ' A Nothing request from the menu builder means no menu is shown.
                    If request IsNot Nothing Then
                        ShowCompatibility(rootHost, request)
                    End If
                End Sub

            AddHandler picker.EmptySpaceContextMenuRequested,
                Sub(sender, e)
                    If e Is Nothing Then
                        Return
                    End If

                    Dim parentHandle = ResolveParentHandle(getParentHandle)
                    ' CurrentPath is read when the event fires, so the menu refers to the folder
                    ' shown at that moment. No closed callback is needed because background
                    ' commands run directly.
                    Dim request = DRAVOLIOFilePickerContextMenuFloatRequestBuilder.CreateBackgroundRequest(rootHost,
                                                                                                       ownerKey & ".FolderContextMenu",
                                                                                                       picker.CurrentPath,
                                                                                                       e.AnchorRectPx,
                                                                                                       parentHandle,
                                                                                                       Sub(commandId) picker.ExecuteBackgroundContextMenuCommand(commandId),
                                                                                                       Nothing)
                    If request IsNot Nothing Then
                        ShowCompatibility(rootHost, request)
                    End If
                End Sub

            AddHandler picker.InlineRenameFailed,
                Sub(sender, e)
                    If e Is Nothing Then
                        Return
                    End If

                    ' A blank failure message is replaced with "Rename failed." before the warning
                    ' is shown.
                    ShowInlineRenameWarning(rootHost,
                                            ownerKey & ".Rename.Warning",
                                            If(String.IsNullOrWhiteSpace(e.Message), "Rename failed.", e.Message),
                                            ResolveParentHandle(getParentHandle))
                End Sub
        End Sub

        ''' <summary>
        ''' Any exception from the getter is logged through the silencer and treated as "no parent".
        ''' A context-menu or prompt handler therefore never fails just because the handle could not
        ''' be read.
        ''' </summary>
        Private Shared Function ResolveParentHandle(getParentHandle As Func(Of DRAVOLIOFloatHandle)) As DRAVOLIOFloatHandle
            If getParentHandle Is Nothing Then
                Return Nothing
            End If

            Try
                Return getParentHandle.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(ResolveParentHandle))
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The placement depends on the parent handle. With a parent, the warning is nested inside
        ''' the picker float; without one, it goes through the host's plain warning message box.
        ''' </summary>
        Private Shared Sub ShowInlineRenameWarning(rootHost As DRAVOLIOSkiaRootHost,
                                                   ownerKey As String,
                                                   message As String,
                                                   parentHandle As DRAVOLIOFloatHandle)
            If rootHost Is Nothing Then
                Return
            End If

            ' This repeats the fallback text, so direct callers with a blank message still get
            ' readable text.
            Dim warningMessage = If(String.IsNullOrWhiteSpace(message), "Rename failed.", message)
            If parentHandle Is Nothing Then
                rootHost.ShowWarningMessageBox(ownerKey, warningMessage, "Rename", "", Nothing)
                Return
            End If

            ' The request builder may return Nothing, in which case no warning appears at all.
            Dim request = rootHost.CreateMessageBoxFloatRequest(ownerKey,
                                                                MessageBoxRequestFactory.Warning(warningMessage, "Rename", ""),
                                                                Nothing,
                                                                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                                                Nothing,
                                                                Nothing,
                                                                Nothing)
            If request Is Nothing Then
                Return
            End If

            ' The warning becomes a popup on the parent float at the SystemCritical layer with no
            ' shield, so it sits above the picker inside the picker's own float.
            request.ParentHandle = parentHandle
            request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
            request.RequestedSlot = DRAVOLIOFloatSlot.Popup
            request.RequestedLayer = DRAVOLIOFloatLayerLevel.SystemCritical
            request.Shield = DRAVOLIOFloatShieldOptions.None
            ShowCompatibility(rootHost, request)
        End Sub

        ''' <summary>
        ''' Asks whether the existing file at path is to be replaced. onYes runs only for Yes; No,
        ''' Escape or the close button leave the picker open. Shown like the rename warning.
        ''' </summary>
        Private Shared Sub ShowOverwriteConfirmation(rootHost As DRAVOLIOSkiaRootHost,
                                                     ownerKey As String,
                                                     path As String,
                                                     parentHandle As DRAVOLIOFloatHandle,
                                                     onYes As Action)
            ' The question shows only the file name. For a selected path C:\docs\a.txt, the text
            ' begins "a.txt already exists".
            Dim request = rootHost.CreateMessageBoxFloatRequest(ownerKey,
                                                                MessageBoxRequestFactory.Question("Confirm Save As", System.IO.Path.GetFileName(path) & " already exists. Do you want to replace it?"),
                                                                Nothing,
                                                                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                                                Nothing,
                                                                Nothing,
                                                                Sub(args)
                                                                    ' onYes runs only for an explicit Yes. A missing
                                                                    ' result or any other answer leaves the session
                                                                    ' untouched and the picker open.
                                                                    If args IsNot Nothing AndAlso args.Result IsNot Nothing AndAlso
                                                                       Equals(args.Result.Value, MessageBoxResult.Yes) Then
                                                                        onYes()
                                                                    End If
                                                                End Sub)
            If request Is Nothing Then
                Return
            End If

            ' Without a parent handle, the prompt keeps the placement produced by
            ' CreateMessageBoxFloatRequest instead of being nested in the picker.
            If parentHandle IsNot Nothing Then
                request.ParentHandle = parentHandle
                request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
                request.RequestedSlot = DRAVOLIOFloatSlot.Popup
                request.RequestedLayer = DRAVOLIOFloatLayerLevel.SystemCritical
                request.Shield = DRAVOLIOFloatShieldOptions.None
            End If
            ShowCompatibility(rootHost, request)
        End Sub

        ''' <summary>
        ''' Tries three sources in order: the surface's own size contract, then the generic
        ''' FilePicker size for the surface kind, then the whole available area. An empty rect is
        ''' returned only when there is no host or no usable area at all.
        ''' </summary>
        Private Shared Function CreateDefaultCenteredBoundsPx(rootHost As DRAVOLIOSkiaRootHost,
                                                              availableBoundsPx As SKRect,
                                                              surface As IMASFloatSurfaceSizeContract) As SKRect

            If rootHost Is Nothing Then
                Return SKRect.Empty
            End If

            If Not IsUsableRect(availableBoundsPx) Then
                ' This second viewport query passes 0.0F, unlike the call in CreateRequest. It is
                ' used only when the viewport passed in is unusable.
                availableBoundsPx = rootHost.GetSurfaceViewportPx(0.0F)
            End If

            If Not IsUsableRect(availableBoundsPx) Then
                Return SKRect.Empty
            End If

            ' The DPI is kept at 0.01 or above, so a host reporting 0 gives 0.01. The
            ' pixel-to-logical conversions then never receive zero.
            Dim dpi = Math.Max(0.01F, rootHost.GetDpi())
            ' The picker itself is passed in as the size contract, so its own sizing gets first
            ' say.
            Dim bounds = DRAVOLIOFloatSurfaceSizeContractResolver.TryResolveCenteredBoundsPixel(surface,
                                                                                           CreateSizeContext(rootHost, availableBoundsPx, dpi),
                                                                                           availableBoundsPx,
                                                                                           dpi,
                                                                                           DRAVOLIOSize.Default)
            ' The fallback ignores the picker and sizes by surface kind with default size and
            ' density.
            If Not IsUsableRect(bounds) Then
                bounds = DRAVOLIOFloatSurfaceSizeResolver.ResolveCenteredBoundsPixel(DRAVOLIOFloatSurfaceKind.FilePicker,
                                                                                availableBoundsPx,
                                                                                dpi,
                                                                                DRAVOLIOSize.Default,
                                                                                DRAVOLIOControlDensity.Default)
            End If

            Return If(IsUsableRect(bounds), bounds, availableBoundsPx)
        End Function

        Private Shared Function CreateSizeContext(rootHost As DRAVOLIOSkiaRootHost,
                                                  availableBoundsPx As SKRect,
                                                  dpi As Single) As DRAVOLIOSizeContext
            Dim safeDpi = Math.Max(0.01F, dpi)
            ' Each side is raised to at least 1 px before conversion. A 0.5 px wide area is
            ' therefore treated as 1 px wide.
            Dim availableLogicalSize = New SKSize(DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1.0F, availableBoundsPx.Width), safeDpi),
                                                  DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1.0F, availableBoundsPx.Height), safeDpi))
            Dim context = ResolveContext(rootHost)

            ' Without a theme context, the size context is built directly from the current runtime
            ' profile. With one, the profile goes through DRAVOLIOSizeLayoutIntegrationGateway.
            If context Is Nothing Then
                ' This four-argument constructor takes the raw runtime profile and the DPI
                ' directly. The gateway path below passes the DPI into the gateway instead.
                Return New DRAVOLIOSizeContext(availableLogicalSize, DRAVOLIORuntimeSizeProfileService.Current, safeDpi, Nothing)
            End If

            Return New DRAVOLIOSizeContext(availableLogicalSize,
                                      DRAVOLIOSizeLayoutIntegrationGateway.Create(context,
                                                                             DRAVOLIORuntimeSizeProfileService.Current,
                                                                             safeDpi,
                                                                             Nothing),
                                      Nothing)
        End Function

        ''' <summary>
        ''' Returns Nothing when there is no host, and also when TryGetContext throws. The exception
        ''' is logged as diagnostic only and does not propagate.
        ''' </summary>
        Private Shared Function ResolveContext(rootHost As DRAVOLIOSkiaRootHost) As JalriRexContext
            If rootHost Is Nothing Then
                Return Nothing
            End If

            Try
                Return rootHost.ThemeHostCore.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "FloatRequestBuilder.ResolveContext",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(ResolveContext))
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' A rect counts as usable only if it is not empty, each side is wider or taller than 1 px,
        ''' and no edge is NaN or infinite. For example, 0,0,800,600 passes, while 0,0,1,600 fails
        ''' because its width is exactly 1.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return rect.IsEmpty = False AndAlso
                   rect.Width > 1.0F AndAlso
                   rect.Height > 1.0F AndAlso
                   Single.IsNaN(rect.Left) = False AndAlso
                   Single.IsNaN(rect.Top) = False AndAlso
                   Single.IsNaN(rect.Right) = False AndAlso
                   Single.IsNaN(rect.Bottom) = False AndAlso
                   Single.IsInfinity(rect.Left) = False AndAlso
                   Single.IsInfinity(rect.Top) = False AndAlso
                   Single.IsInfinity(rect.Right) = False AndAlso
                   Single.IsInfinity(rect.Bottom) = False
        End Function

        ''' <summary>
        ''' Shows a request through the host's float runtime and returns the new handle, or Nothing
        ''' when there is no host, no request or no result.
        ''' </summary>
        Private Shared Function ShowCompatibility(rootHost As DRAVOLIOSkiaRootHost,
                                                  request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            If rootHost Is Nothing OrElse request Is Nothing Then
                Return Nothing
            End If

            Dim result = rootHost.FloatRuntimeCore.ShowEx(request)
            If result IsNot Nothing AndAlso result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                ' A rejected show throws. Inside the picker event handlers, this exception leaves
                ' the handler instead of being swallowed.
                Throw New InvalidOperationException($"Float show rejected: {result.Reason}")
            End If

            ' A result with any other status passes its handle through unchanged.
            Return If(result Is Nothing, Nothing, result.Handle)
        End Function

    End Class

End Namespace
