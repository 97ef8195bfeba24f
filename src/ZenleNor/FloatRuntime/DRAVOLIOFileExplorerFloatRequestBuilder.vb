' Builds and shows a floating file-explorer window on a Skia root host. CreateRequest clones the
' options, builds the explorer view and wraps it in float content that takes input and closes on
' Escape. It then wires explorer events to the float session and to nested floats, and picks the
' initial bounds. The nested floats are the view-mode picker, item and background context menus,
' and rename warnings. They use owner keys derived from the trimmed owner key and are parented to
' the explorer's handle once OnOpened has delivered it. Item activation accepts the session with a
' DRAVOLIOFileExplorerFloatResult snapshot, posted to the synchronization context captured during
' wiring.
Imports System.Threading
Imports SkiaSharp
Imports ZenleNor.Components
Imports ZenleNor.Layout
Imports ZenleNor.Host
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.FloatRuntime

''' <summary>
''' Holds only shared members; the private constructor keeps it from being instantiated.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerFloatRequestBuilder
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the request without showing it. A null host or a blank owner key throws. The owner
    ''' key is trimmed, so "  main " becomes "main", and nested floats use keys such as
    ''' "main.ViewMode".
    ''' </summary>
    Friend Shared Function CreateRequest(
        rootHost As DRAVOLIOSkiaRootHost,
        ownerKey As String,
        Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
        Optional initialBoundsPx As SKRect = Nothing,
        Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
        Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        If String.IsNullOrWhiteSpace(ownerKey) Then Throw New ArgumentException("FileExplorer Float requires a non-empty ownerKey.", NameOf(ownerKey))

        ' Missing options fall back to the defaults. The event handlers wired below capture this
        ' clone, not the caller's instance.
        Dim explorerOptions = If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault()).Clone()
        Dim explorer = CreateExplorerFromOptions(explorerOptions)
        ' The content is bound to the host's theme core and calls the host's invalidate method
        ' when it needs a repaint.
        Dim hostContent = New DRAVOLIOFloatControlsContent("DRAVOLIOFileExplorerFloatContent", rootHost.ThemeHostCore, AddressOf rootHost.RequestInvalidate)
        hostContent.Add(explorer)
        hostContent.AcceptsPointerInput = True
        hostContent.AcceptsKeyboardInput = True
        hostContent.AcceptsTextInput = True
        ' Escape closes the explorer, but a pointer press outside it does not; the outside press
        ' is flagged to be swallowed instead.
        hostContent.CloseOnEscape = True
        hostContent.CloseOnOutsidePointer = False
        hostContent.SwallowOutsidePointer = True

        ' Stays Nothing until OnOpened runs. The lambda handed to WireExplorerToSession reads it
        ' only when an event fires, so a nested float opened before then gets a Nothing parent.
        Dim handleHolder As DRAVOLIOFloatHandle = Nothing
        WireExplorerToSession(rootHost, ownerKey.Trim(), explorer, hostContent, explorerOptions, Function() handleHolder)

        Dim request = New DRAVOLIOFloatRequest With {
            .FloatKey = "DRAVOLIO.FileExplorer",
            .OwnerKey = ownerKey.Trim(),
            .Content = hostContent,
            .ShowPolicy = showPolicy,
            .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
            .OnOpened = Sub(handle)
                            ' Stored before the caller's callback runs, so nested floats requested
                            ' from inside that callback already see the handle.
                            handleHolder = handle
                            If onOpened IsNot Nothing Then onOpened(handle)
                        End Sub,
            .OnClosed = onClosed
        }

        ' The viewport is kept as the available bounds only when both sides exceed 1 px.
        Dim availablePx = rootHost.GetSurfaceViewportPx(0F)
        If IsUsableRect(availablePx) Then request.AvailableBoundsPx = availablePx

        ' Bounds are chosen in this order: the explicit argument, then options.BoundsPx, then a
        ' centered rect computed for the explorer. The default SKRect parameter is empty, so
        ' omitting it falls through to the next choice.
        If IsUsableRect(initialBoundsPx) Then
            request.InitialBoundsPx = initialBoundsPx
        ElseIf IsUsableRect(explorerOptions.BoundsPx) Then
            request.InitialBoundsPx = explorerOptions.BoundsPx
        Else
            ' The explorer view itself is passed as the sizing surface for the centered-bounds
            ' calculation.
            request.InitialBoundsPx = CreateDefaultCenteredBoundsPx(rootHost, availablePx, explorer)
        End If

        Return request
    End Function

    ''' <summary>
    ''' Creates and immediately shows the request. Returns the handle, or Nothing when the runtime
    ''' returns no result, and throws InvalidOperationException when the show is rejected.
    ''' </summary>
    Friend Shared Function Show(
        rootHost As DRAVOLIOSkiaRootHost,
        ownerKey As String,
        Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
        Optional initialBoundsPx As SKRect = Nothing,
        Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
        Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

        Dim request = CreateRequest(rootHost, ownerKey, options, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
        Return ShowCompatibility(rootHost, request)
    End Function

    ''' <summary>
    ''' Applies the options in a fixed order: close button, placeholder, view mode, roots,
    ''' navigation, and finally ConfigureExplorer, so the callback sees a fully set-up view and can
    ''' override any earlier setting.
    ''' </summary>
    Private Shared Function CreateExplorerFromOptions(options As DRAVOLIOFileExplorerFloatOptions) As DRAVOLIOFileExplorerView
        Dim explorer = New DRAVOLIOFileExplorerView() With {
            .Name = "DRAVOLIOFileExplorerFloatView"
        }

        explorer.ShowCloseButton = options.ShowCloseButton
        ' A null placeholder becomes an empty string.
        explorer.CommandBar.SearchPlaceholder = If(options.SearchPlaceholder, String.Empty)
        explorer.SetViewMode(options.InitialViewMode)

        ' An explicit Root wins over UseDefaultComputerRoot; with neither set, no root is added.
        If options.Root IsNot Nothing Then
            explorer.AddRoot(options.Root)
            explorer.RebuildFromModel()
        ElseIf options.UseDefaultComputerRoot Then
            explorer.LoadDefaultComputerRoot()
        End If

        ' Navigation runs only after any root has been loaded.
        If options.InitialFolder IsNot Nothing Then
            explorer.NavigateToFolder(options.InitialFolder)
        End If

        If options.ConfigureExplorer IsNot Nothing Then
            options.ConfigureExplorer.Invoke(explorer)
        End If

        Return explorer
    End Function

    ''' <summary>
    ''' Connects explorer events to the session and to the nested floats. Each nested request takes
    ''' rootHost and the ownerKey-derived key as its first two arguments and uses the parent handle
    ''' resolved at the moment the event fires.
    ''' </summary>
    Private Shared Sub WireExplorerToSession(
        rootHost As DRAVOLIOSkiaRootHost,
        ownerKey As String,
        explorer As DRAVOLIOFileExplorerView,
        hostContent As DRAVOLIOFloatControlsContent,
        options As DRAVOLIOFileExplorerFloatOptions,
        getParentHandle As Func(Of DRAVOLIOFloatHandle))

        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        If explorer Is Nothing Then Throw New ArgumentNullException(NameOf(explorer))
        If hostContent Is Nothing Then Throw New ArgumentNullException(NameOf(hostContent))
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

        ' The close button cancels the session; if the content is not yet attached to a session,
        ' nothing happens.
        AddHandler explorer.CloseRequested, Sub(sender As Object, e As EventArgs)
                                                Dim session = hostContent.Session
                                                If session IsNot Nothing Then session.Cancel()
                                            End Sub

        ' Captured on the thread that builds the request, so a later accept runs there even when
        ' activation is raised from another thread.
        Dim sessionContext = SynchronizationContext.Current

        AddHandler explorer.ExplorerItemActivated, Sub(sender As Object, e As DRAVOLIOFileExplorerItemActivatedEventArgs)
                                                      ' With AcceptOnItemActivated off, activation is left
                                                      ' entirely to the explorer and the session stays
                                                      ' open.
                                                      If Not options.AcceptOnItemActivated Then Return
                                                      PostToSessionContext(sessionContext, Sub()
                                                                                              Dim session = hostContent.Session
                                                                                              ' The result snapshot is taken when the posted
                                                                                              ' action runs, not when the event fired, so any
                                                                                              ' selection change in between is reflected.
                                                                                              If session IsNot Nothing Then session.Accept(DRAVOLIOFileExplorerFloatResult.FromExplorer(explorer))
                                                                                          End Sub)
                                                  End Sub

        AddHandler explorer.ViewModeRequested, Sub(sender As Object, e As DRAVOLIOFileExplorerViewModeRequestedEventArgs)
                                                  If e Is Nothing Then Return
                                                  ' Marked handled before the request is built, even
                                                  ' if the builder returns Nothing and no picker
                                                  ' appears.
                                                  e.Handled = True
                                                  Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                                                  If getParentHandle IsNot Nothing Then parentHandle = getParentHandle()
                                                  ' Passes the current view mode and anchor rect; the
                                                  ' picker's choice is applied back through
                                                  ' SetViewMode.
                                                  Dim request = DRAVOLIOFileExplorerViewModeFloatRequestBuilder.CreateRequest(
                                                      rootHost,
                                                      ownerKey & ".ViewMode",
                                                      e.CurrentViewMode,
                                                      e.AnchorRectPx,
                                                      parentHandle,
                                                      Sub(mode) explorer.SetViewMode(mode),
                                                      Nothing)

                                                  If request IsNot Nothing Then ShowCompatibility(rootHost, request)
                                              End Sub

        AddHandler explorer.ItemContextMenuRequested, Sub(sender As Object, e As DRAVOLIOFileExplorerItemContextMenuRequestedEventArgs)
                                                         If e Is Nothing OrElse e.Item Is Nothing Then Return

                                                         Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                                                         If getParentHandle IsNot Nothing Then parentHandle = getParentHandle()
                                                         ' Local to each menu invocation. Rename is deferred
                                                         ' until the menu's closed callback instead of
                                                         ' starting while the menu is still open.
                                                         Dim pendingRename As DRAVOLIOFileExplorerItem = Nothing
                                                         Dim request = DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder.CreateRequest(
                                                             rootHost,
                                                             ownerKey & ".ItemContextMenu",
                                                             e.Item,
                                                             e.AnchorRectPx,
                                                             parentHandle,
                                                             Sub(commandId, item)
                                                                 ' A null command id becomes empty and is trimmed
                                                                 ' before an ordinal match. For example, "
                                                                 ' fileExplorer.item.rename " matches, but
                                                                 ' "FileExplorer.Item.Rename" is passed on to
                                                                 ' ExecuteItemContextMenuCommand.
                                                                 Dim resolvedCommandId = If(commandId, String.Empty).Trim()
                                                                 If String.Equals(resolvedCommandId, "fileExplorer.item.rename", StringComparison.Ordinal) Then
                                                                     pendingRename = item
                                                                 Else
                                                                     explorer.ExecuteItemContextMenuCommand(resolvedCommandId, item)
                                                                 End If
                                                             End Sub,
                                                             Sub(args)
                                                                 ' Read and clear, so a repeated closed callback
                                                                 ' starts the rename at most once.
                                                                 Dim renameItem = pendingRename
                                                                 pendingRename = Nothing
                                                                 If renameItem IsNot Nothing Then explorer.BeginInlineRenameItem(renameItem)
                                                             End Sub)

                                                         If request IsNot Nothing Then ShowCompatibility(rootHost, request)
                                                     End Sub

        AddHandler explorer.EmptySpaceContextMenuRequested, Sub(sender As Object, e As DRAVOLIOFileExplorerEmptySpaceContextMenuRequestedEventArgs)
                                                               If e Is Nothing Then Return

                                                               Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                                                               If getParentHandle IsNot Nothing Then parentHandle = getParentHandle()
                                                               ' The background menu targets the folder that is
                                                               ' current when the menu is requested; its commands
                                                               ' run through ExecuteBackgroundContextMenuCommand.
                                                               Dim request = DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder.CreateBackgroundRequest(
                                                                   rootHost,
                                                                   ownerKey & ".FolderContextMenu",
                                                                   explorer.CurrentFolder,
                                                                   e.AnchorRectPx,
                                                                   parentHandle,
                                                                   Sub(commandId) explorer.ExecuteBackgroundContextMenuCommand(commandId),
                                                                   Nothing)

                                                               If request IsNot Nothing Then ShowCompatibility(rootHost, request)
                                                           End Sub

        ' A blank failure message is replaced with "Rename failed." before the warning is shown.
        AddHandler explorer.InlineRenameFailed, Sub(sender As Object, e As DRAVOLIOFileExplorerInlineRenameFailedEventArgs)
                                                     If e Is Nothing Then Return
                                                     Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                                                     If getParentHandle IsNot Nothing Then parentHandle = getParentHandle()
                                                     ShowInlineRenameWarning(rootHost,
                                                                             ownerKey & ".Rename.Warning",
                                                                             If(String.IsNullOrWhiteSpace(e.Message), "Rename failed.", e.Message),
                                                                             parentHandle)
                                                 End Sub
    End Sub

    ''' <summary>
    ''' Posts the action asynchronously when a context exists and otherwise runs it inline. Both
    ''' paths route exceptions to SwallowFileSystemBoundary, so a failing accept does not propagate
    ''' to the caller.
    ''' </summary>
    Private Shared Sub PostToSessionContext(context As SynchronizationContext, action As Action)
        If action Is Nothing Then Return

        If context IsNot Nothing Then
            context.Post(Sub(state)
                             Try
                                 action()
                             Catch ex As Exception
                                 DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing)
                             End Try
                         End Sub,
                         Nothing)
            Return
        End If

        Try
            action()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' With no parent handle, a plain warning message box is shown through the host. With one, a
    ''' message-box request is built and retargeted as a SystemCritical popup inside the parent
    ''' float, without a shield.
    ''' </summary>
    Private Shared Sub ShowInlineRenameWarning(rootHost As DRAVOLIOSkiaRootHost,
                                               ownerKey As String,
                                               message As String,
                                               parentHandle As DRAVOLIOFloatHandle)
        If rootHost Is Nothing Then Return

        Dim text = If(String.IsNullOrWhiteSpace(message), "Rename failed.", message)
        If parentHandle Is Nothing Then
            rootHost.ShowWarningMessageBox(ownerKey, text, "Rename", "", Nothing)
            Return
        End If

        ' Passes an empty rect, so the message-box request gets no explicit initial bounds from
        ' this call.
        Dim request = rootHost.CreateMessageBoxFloatRequest(
            ownerKey,
            MessageBoxRequestFactory.Warning(text, "Rename", ""),
            New SKRect(),
            DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            Nothing,
            Nothing,
            Nothing)

        ' When the host builds no request, nothing is shown and no invalidation is requested.
        If request Is Nothing Then Return
        request.ParentHandle = parentHandle
        request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
        request.RequestedSlot = DRAVOLIOFloatSlot.Popup
        request.RequestedLayer = DRAVOLIOFloatLayerLevel.SystemCritical
        request.Shield = DRAVOLIOFloatShieldOptions.None
        ShowCompatibility(rootHost, request)
        ' Asks the host to repaint after the warning has been submitted.
        rootHost.RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Tries three sources in turn: the surface's own size contract, then the generic FileExplorer
    ''' sizing, then the whole available rect. Returns SKRect.Empty when there is no host or no
    ''' usable viewport, even after re-reading it from the host.
    ''' </summary>
    Private Shared Function CreateDefaultCenteredBoundsPx(rootHost As DRAVOLIOSkiaRootHost,
                                                          availablePx As SKRect,
                                                          surface As IMASFloatSurfaceSizeContract) As SKRect
        If rootHost Is Nothing Then Return SKRect.Empty
        If Not IsUsableRect(availablePx) Then availablePx = rootHost.GetSurfaceViewportPx(0F)
        If Not IsUsableRect(availablePx) Then Return SKRect.Empty

        ' DPI is clamped to at least 0.01, so a zero or negative value from the host never reaches
        ' the pixel and logical conversions.
        Dim dpi = Math.Max(0.01F, rootHost.GetDpi())
        Dim centered = DRAVOLIOFloatSurfaceSizeContractResolver.TryResolveCenteredBoundsPixel(
            surface,
            CreateSizeContext(rootHost, availablePx, dpi),
            availablePx,
            dpi,
            DRAVOLIOSize.Default)

        If Not IsUsableRect(centered) Then
            centered = DRAVOLIOFloatSurfaceSizeResolver.ResolveCenteredBoundsPixel(
                DRAVOLIOFloatSurfaceKind.FileExplorer,
                availablePx,
                dpi,
                DRAVOLIOSize.Default,
                DRAVOLIOControlDensity.Default)
        End If

        Return If(IsUsableRect(centered), centered, availablePx)
    End Function

    ''' <summary>
    ''' Converts the available pixel size to logical units with each side floored at 1 px. It uses
    ''' the theme context through the layout gateway when one resolves, and the runtime size profile
    ''' directly when it does not.
    ''' </summary>
    Private Shared Function CreateSizeContext(rootHost As DRAVOLIOSkiaRootHost,
                                              availableBoundsPx As SKRect,
                                              dpi As Single) As DRAVOLIOSizeContext
        Dim safeDpi = Math.Max(0.01F, dpi)
        Dim logicalSize = New SKSize(
            DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1F, availableBoundsPx.Width), safeDpi),
            DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1F, availableBoundsPx.Height), safeDpi))

        Dim context = ResolveContext(rootHost)
        If context Is Nothing Then Return New DRAVOLIOSizeContext(logicalSize, DRAVOLIORuntimeSizeProfileService.Current, safeDpi, Nothing)
        Return New DRAVOLIOSizeContext(logicalSize, DRAVOLIOSizeLayoutIntegrationGateway.Create(context, DRAVOLIORuntimeSizeProfileService.Current, safeDpi, Nothing), Nothing)
    End Function

    ''' <summary>
    ''' Any exception from the theme host is reported as diagnostic-only and turned into Nothing, so
    ''' sizing continues without a theme context.
    ''' </summary>
    Private Shared Function ResolveContext(rootHost As DRAVOLIOSkiaRootHost) As JalriRexContext
        If rootHost Is Nothing Then Return Nothing
        Try
            Return rootHost.ThemeHostCore.TryGetContext()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "FloatRequestBuilder.ResolveContext", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Requires a non-empty rect with both sides strictly greater than 1. A 1×500 rect fails, and
    ''' so does the zero default SKRect, which is why it can mean "not supplied".
    ''' </summary>
    Private Shared Function IsUsableRect(rect As SKRect) As Boolean
        Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
    End Function

    ''' <summary>
    ''' Submits the request through ShowEx. A Nothing result yields Nothing, a Rejected status
    ''' throws with the runtime's reason, and any other status returns the handle. Nested-float
    ''' handlers call this too, so a rejection throws out of the explorer's event.
    ''' </summary>
    Private Shared Function ShowCompatibility(rootHost As DRAVOLIOSkiaRootHost,
                                              request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
        If rootHost Is Nothing OrElse request Is Nothing Then Return Nothing

        Dim result = rootHost.FloatRuntimeCore.ShowEx(request)
        If result IsNot Nothing AndAlso result.Status = DRAVOLIOFloatShowStatus.Rejected Then
            Throw New InvalidOperationException("Float show rejected: " & result.Reason)
        End If

        Return If(result Is Nothing, Nothing, result.Handle)
    End Function
End Class

''' <summary>
''' Immutable snapshot of the explorer's selection and location, passed to session.Accept when an
''' item is activated.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerFloatResult
    Friend Sub New(selectedItem As DRAVOLIOFileExplorerItem,
                   selectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem),
                   currentFolder As DRAVOLIOFileExplorerItem,
                   currentPath As String,
                   currentDisplayPath As String)
        Me.SelectedItem = selectedItem
        ' Null inputs are normalized to an empty list and empty strings, so readers never need
        ' null checks on these members.
        Me.SelectedItems = If(selectedItems, New List(Of DRAVOLIOFileExplorerItem)())
        Me.CurrentFolder = currentFolder
        Me.CurrentPath = If(currentPath, String.Empty)
        Me.CurrentDisplayPath = If(currentDisplayPath, String.Empty)
    End Sub

    Friend ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem
    Friend ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
    Friend ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem
    Friend ReadOnly Property CurrentPath As String
    Friend ReadOnly Property CurrentDisplayPath As String

    ''' <summary>
    ''' A null explorer yields an empty result. Otherwise the selected items are copied into a new
    ''' list, skipping null entries, so later selection changes in the view do not alter this
    ''' result's list.
    ''' </summary>
    Friend Shared Function FromExplorer(explorer As DRAVOLIOFileExplorerView) As DRAVOLIOFileExplorerFloatResult
        If explorer Is Nothing Then Return New DRAVOLIOFileExplorerFloatResult(Nothing, New List(Of DRAVOLIOFileExplorerItem)(), Nothing, String.Empty, String.Empty)

        Dim selected = New List(Of DRAVOLIOFileExplorerItem)()
        Dim source = explorer.SelectedItems
        If source IsNot Nothing Then
            For Each item In source
                If item IsNot Nothing Then selected.Add(item)
            Next
        End If

        Return New DRAVOLIOFileExplorerFloatResult(explorer.SelectedItem,
                                              selected,
                                              explorer.CurrentFolder,
                                              explorer.CurrentPath,
                                              explorer.CurrentDisplayPath)
    End Function
End Class

End Namespace
