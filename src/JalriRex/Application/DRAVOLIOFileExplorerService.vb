' Opens file-explorer floats on the root host's float runtime and keeps a count of open floats for
' each owner key. Each public Show entry point builds a DRAVOLIOFloatRequest through one of the
' Create methods, then passes it to ShowRequest. ShowRequest wraps the request's OnClosed so the
' owner's count drops when the float closes, and CloseByOwner reads that count. Owner keys are
' normalized at every step, so blank keys fall back to one shared default. When a caller supplies
' its own explorer view, its events are hooked up while the request is built and unhooked when the
' float closes; a view-mode event opens a child float under the explorer's handle.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports JalriRex.Components
Imports JalriRex.FloatRuntime
Imports JalriRex.Host
Imports SkiaSharp

Namespace JalriRex.Application
    ''' <summary>Framework-internal File Explorer application helper; not a public consumer API.</summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerService
        ''' <summary>
        ''' Fallback owner key used whenever a caller passes Nothing, an empty string or whitespace,
        ''' so all such calls share this single owner.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.FileExplorer.Service"

        ''' <summary>
        ''' Supplies the float runtime, theme host, viewport, DPI and invalidation for every float
        ''' this service opens.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Guards only _activeOwnerKeys; the detach map is locked on itself instead.
        ''' </summary>
        Private ReadOnly _ownerGate As New Object()
        ''' <summary>
        ''' Count of registered, not yet closed floats for each normalized owner key, compared
        ''' ordinally and so case-sensitively. Entries are removed when their count reaches zero, so
        ''' a key being present means at least one float is counted for it.
        ''' </summary>
        Private ReadOnly _activeOwnerKeys As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ''' <summary>
        ''' Maps each explorer float content to the action that removes the explorer handlers
        ''' wired for it. It is only accessed under a lock on itself.
        ''' </summary>
        Private ReadOnly _explorerDetachByContent As New Dictionary(Of DRAVOLIOFloatControlsContent, Action)()

        ''' <summary>
        ''' Rejects a null host up front, because nearly every member dereferences _rootHost.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        Friend Function ShowComputer(Optional ownerKey As String = DefaultOwnerKey,
                                     Optional onClosed As Action = Nothing,
                                     Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                                     Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
            ' The typed Nothing makes overload resolution pick the six-parameter overload rather
            ' than call this one again; the parameterless onClosed is adapted to take close args.
            Return ShowComputer(ownerKey, DRAVOLIOFileExplorerFloatOptions.CreateDefault(), CType(Nothing, Action(Of DRAVOLIOFloatHandle)), ToClosedCallback(onClosed), onAccepted, onCancelled)
        End Function

        Friend Function ShowComputer(ownerKey As String,
                                     options As DRAVOLIOFileExplorerFloatOptions,
                                     Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                     Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                                     Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
            ' The three close callbacks are merged into one before the request is built;
            ' ShowRequest later wraps that result again for owner tracking.
            Dim request = CreateComputerRequest(ownerKey, options, onOpened, ComposeExplorerClosedCallback(onClosed, onAccepted, onCancelled))
            Return ShowRequest(request)
        End Function

        Friend Function CreateComputerRequest(Optional ownerKey As String = DefaultOwnerKey,
                                              Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                              Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Dim owner = NormalizeOwnerKey(ownerKey)
            ' The flag set below is written on the object that Clone returns, not on the caller's
            ' options reference.
            Dim effectiveOptions = (If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault())).Clone()
            effectiveOptions.UseDefaultComputerRoot = True
            ' Bounds always come from the viewport-based default here, so options.BoundsPx is
            ' ignored, unlike CreateRequest.
            Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(
                _rootHost,
                owner,
                effectiveOptions,
                GetDefaultExplorerBoundsPx(),
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                DRAVOLIOFloatShieldOptions.None,
                onOpened,
                onClosed)
        End Function

        Friend Function Show(options As DRAVOLIOFileExplorerFloatOptions,
                             Optional ownerKey As String = DefaultOwnerKey,
                             Optional onClosed As Action = Nothing,
                             Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                             Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
            ' Same adaptation as the short ShowComputer: a typed Nothing picks the long overload
            ' and a plain onClosed is wrapped.
            Return Show(ownerKey, options, CType(Nothing, Action(Of DRAVOLIOFloatHandle)), ToClosedCallback(onClosed), onAccepted, onCancelled)
        End Function

        Friend Function Show(ownerKey As String,
                             options As DRAVOLIOFileExplorerFloatOptions,
                             Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                             Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                             Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                             Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
            Dim request = CreateRequest(ownerKey, options, onOpened, ComposeExplorerClosedCallback(onClosed, onAccepted, onCancelled))
            Return ShowRequest(request)
        End Function

        ''' <summary>
        ''' Like CreateComputerRequest, except the computer root is left as the options say and the
        ''' starting bounds come from options.BoundsPx when that rectangle is usable.
        ''' </summary>
        Friend Function CreateRequest(ownerKey As String,
                                      options As DRAVOLIOFileExplorerFloatOptions,
                                      Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                      Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Dim owner = NormalizeOwnerKey(ownerKey)
            Dim effectiveOptions = (If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault())).Clone()
            Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(
                _rootHost,
                owner,
                effectiveOptions,
                ResolveInitialBoundsPx(effectiveOptions.BoundsPx),
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                DRAVOLIOFloatShieldOptions.None,
                onOpened,
                onClosed)
        End Function

        Friend Function ShowExplorer(explorer As DRAVOLIOFileExplorerView,
                                     Optional ownerKey As String = DefaultOwnerKey,
                                     Optional onClosed As Action = Nothing) As DRAVOLIOFloatHandle
            ' Starts the caller's explorer view at the viewport-based default bounds under the
            ' given or default owner.
            Return ShowExplorer(explorer, ownerKey, GetDefaultExplorerBoundsPx(), DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, CType(Nothing, Action(Of DRAVOLIOFloatHandle)), ToClosedCallback(onClosed))
        End Function

        Friend Function ShowExplorer(explorer As DRAVOLIOFileExplorerView,
                                     ownerKey As String,
                                     initialBoundsPx As SKRect,
                                     Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                     Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Dim request = CreateExplorerRequest(explorer, ownerKey, initialBoundsPx, showPolicy, onOpened, onClosed)
            Return ShowRequest(request)
        End Function

        ''' <summary>
        ''' Starts the caller's explorer view at the given bounds; bounds that are 1 pixel wide or
        ''' narrower, or 1 pixel tall or shorter, are replaced by the default in
        ''' CreateExplorerRequest.
        ''' </summary>
        Friend Function ShowExplorerAt(explorer As DRAVOLIOFileExplorerView,
                                       explorerBoundsPx As SKRect,
                                       Optional ownerKey As String = DefaultOwnerKey,
                                       Optional onClosed As Action = Nothing) As DRAVOLIOFloatHandle
            Return ShowExplorer(explorer, ownerKey, explorerBoundsPx, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, CType(Nothing, Action(Of DRAVOLIOFloatHandle)), ToClosedCallback(onClosed))
        End Function

        ''' <summary>
        ''' An omitted initialBoundsPx is the zero SKRect, which fails IsUsableRect and so resolves
        ''' to the default bounds.
        ''' </summary>
        Friend Function CreateExplorerRequest(explorer As DRAVOLIOFileExplorerView,
                                              Optional ownerKey As String = DefaultOwnerKey,
                                              Optional initialBoundsPx As SKRect = Nothing,
                                              Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                              Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            If explorer Is Nothing Then Throw New ArgumentNullException(NameOf(explorer))

            Dim owner = NormalizeOwnerKey(ownerKey)
            ' A new content object is made for every request, so each request gets its own detach
            ' entry in _explorerDetachByContent.
            Dim controlsContent As New DRAVOLIOFloatControlsContent(
                "DRAVOLIOFileExplorerFloatContent",
                _rootHost.ThemeHostCore,
                AddressOf _rootHost.RequestInvalidate)
            controlsContent.Add(explorer)
            controlsContent.AcceptsPointerInput = True
            controlsContent.AcceptsKeyboardInput = True
            controlsContent.AcceptsTextInput = True
            controlsContent.CloseOnEscape = True
            controlsContent.CloseOnOutsidePointer = False
            controlsContent.SwallowOutsidePointer = True

            ' The lambda passed below captures this variable rather than its current value. It
            ' stays Nothing until OnOpened sets it, so a view-mode request raised before the float
            ' opens gets no parent handle.
            Dim parentHandle As DRAVOLIOFloatHandle = Nothing
            WireExplorerToFloat(explorer, controlsContent, owner, Function() parentHandle)

            ' Every explorer float built here shares this one FloatKey; only OwnerKey tells them
            ' apart.
            Dim request = New DRAVOLIOFloatRequest With {
                .FloatKey = "DRAVOLIO.FileExplorer",
                .OwnerKey = owner,
                .Content = controlsContent,
                .ShowPolicy = showPolicy,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .InitialBoundsPx = ResolveInitialBoundsPx(initialBoundsPx),
                .OnOpened = Sub(handle As DRAVOLIOFloatHandle)
                                ' Records the live handle so later view-mode floats can be
                                ' parented to this explorer.
                                parentHandle = handle
                                If onOpened IsNot Nothing Then onOpened(handle)
                            End Sub,
                .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                ' Handlers are detached before the caller's callback runs, so they
                                ' are removed even if that callback throws.
                                DetachExplorer(controlsContent)
                                If onClosed IsNot Nothing Then onClosed(args)
                            End Sub
            }
            ' AvailableBoundsPx is set only when the viewport is wider and taller than 1 pixel;
            ' otherwise the request keeps its own value.
            Dim viewportBounds = _rootHost.GetSurfaceViewportPx(0.0F)
            If IsUsableRect(viewportBounds) Then
                request.AvailableBoundsPx = viewportBounds
            End If
            Return request
        End Function

        ''' <summary>
        ''' Order matters. OnClosed is wrapped first, then the owner is counted, then the float is
        ''' shown. Counting before Show means an OnClosed fired during Show finds a count to lower;
        ''' counted after, UnregisterOwnerKey would return early and the later increment would stay
        ''' behind.
        ''' </summary>
        Private Function ShowRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
            Dim protectedRequest = ProtectOwnedRequest(request)
            Dim owner = NormalizeOwnerKey(protectedRequest.OwnerKey)
            Dim handle As DRAVOLIOFloatHandle = Nothing
            RegisterOwnerKey(owner)
            Try
                handle = _rootHost.FloatRuntimeCore.Show(protectedRequest)
                ' A Nothing handle is treated as not shown, so the count added above is taken back
                ' at once.
                If handle Is Nothing Then
                    UnregisterOwnerKey(owner)
                End If
            Catch
                ' Undoes the registration when Show throws, then rethrows the original exception.
                UnregisterOwnerKey(owner)
                Throw
            End Try
            ' A redraw is requested even when no handle came back.
            _rootHost.RequestInvalidate()
            Return handle
        End Function

        ''' <summary>
        ''' Changes the request in place: its owner key is normalized and OnClosed is replaced by a
        ''' wrapper. The Finally block lowers the owner's count even when the caller's callback
        ''' throws.
        ''' </summary>
        Private Function ProtectOwnedRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatRequest
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

            Dim owner = NormalizeOwnerKey(request.OwnerKey)
            Dim userClosed = request.OnClosed
            request.OwnerKey = owner
            request.OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                   Try
                                       If userClosed IsNot Nothing Then userClosed(args)
                                   Finally
                                       UnregisterOwnerKey(owner)
                                   End Try
                               End Sub
            Return request
        End Function

        ''' <summary>
        ''' Example: two shows under "Docs" leave a count of 2, one close leaves 1, and the second
        ''' close removes the key.
        ''' </summary>
        Private Sub RegisterOwnerKey(ownerKey As String)
            Dim owner = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                Dim count As Integer = 0
                _activeOwnerKeys.TryGetValue(owner, count)
                _activeOwnerKeys(owner) = count + 1
            End SyncLock
        End Sub

        Private Sub UnregisterOwnerKey(ownerKey As String)
            Dim owner = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                Dim count As Integer = 0
                ' An owner with no entry is ignored, so an unregister without a matching register
                ' changes nothing.
                If Not _activeOwnerKeys.TryGetValue(owner, count) Then Return
                If count <= 1 Then
                    _activeOwnerKeys.Remove(owner)
                Else
                    _activeOwnerKeys(owner) = count - 1
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' True while at least one float registered under the normalized key has not yet been
        ''' unregistered.
        ''' </summary>
        Private Function IsActiveOwnerKey(ownerKey As String) As Boolean
            Dim owner = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                Return _activeOwnerKeys.ContainsKey(owner)
            End SyncLock
        End Function

        Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
            ' A Nothing handle reports closed without calling the runtime.
            If handle Is Nothing Then Return False
            Return _rootHost.FloatRuntimeCore.IsOpen(handle)
        End Function

        Friend Sub Close(handle As DRAVOLIOFloatHandle, Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)
            ' A Nothing handle is ignored, and no redraw is requested.
            If handle Is Nothing Then Return
            _rootHost.FloatRuntimeCore.Close(handle, reason)
            _rootHost.RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Returns early, without calling the runtime or requesting a redraw, unless this service
        ''' currently counts a float for the owner. Floats of that owner shown on the runtime by
        ''' other code are therefore left open when none came from here.
        ''' </summary>
        Friend Sub CloseByOwner(ownerKey As String, Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)
            Dim owner = NormalizeOwnerKey(ownerKey)
            If Not IsActiveOwnerKey(owner) Then Return
            _rootHost.FloatRuntimeCore.CloseByOwner(owner, reason)
            _rootHost.RequestInvalidate()
        End Sub

        Private Sub WireExplorerToFloat(explorer As DRAVOLIOFileExplorerView,
                                        content As DRAVOLIOFloatControlsContent,
                                        ownerKey As String,
                                        getParentHandle As Func(Of DRAVOLIOFloatHandle))
            ' The explorer's close request cancels the float's session; the null-conditional makes
            ' it do nothing while the content has no session.
            Dim closeHandler As EventHandler = Sub(sender As Object, e As EventArgs) content.Session?.Cancel()
            AddHandler explorer.CloseRequested, closeHandler

            ' Marks the event handled and opens a child float under the owner key plus
            ' ".ViewMode", so "Docs" becomes "Docs.ViewMode" and is counted apart from the
            ' explorer's own owner.
            Dim viewModeHandler As EventHandler(Of DRAVOLIOFileExplorerViewModeRequestedEventArgs) = Sub(sender As Object, e As DRAVOLIOFileExplorerViewModeRequestedEventArgs)
                                                       If e Is Nothing Then Return
                                                       e.Handled = True
                                                       Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                                                       ' The handle is read when the event fires, not when
                                                       ' the handler was wired, so it reflects whatever
                                                       ' OnOpened stored.
                                                       If getParentHandle IsNot Nothing Then parentHandle = getParentHandle()
                                                       Dim request = DRAVOLIOFileExplorerViewModeFloatRequestBuilder.CreateRequest(
                                                           _rootHost,
                                                           ownerKey & ".ViewMode",
                                                           e.CurrentViewMode,
                                                           e.AnchorRectPx,
                                                           parentHandle,
                                                           Sub(args As DRAVOLIOFloatClosedEventArgs)
                                                               ' The view mode changes only on an accepted close
                                                               ' whose result value is a DRAVOLIOListViewMode.
                                                               ' Cancelling or any other result keeps the current
                                                               ' mode.
                                                               If args IsNot Nothing AndAlso
                                                                  args.WasAccepted AndAlso
                                                                  args.Result IsNot Nothing AndAlso
                                                                  args.Result.Value IsNot Nothing AndAlso
                                                                  TypeOf args.Result.Value Is DRAVOLIOListViewMode Then
                                                                   explorer.SetViewMode(CType(args.Result.Value, DRAVOLIOListViewMode))
                                                               End If
                                                           End Sub)
                                                       ' Goes through ShowRequest so the child float's
                                                       ' owner is counted and uncounted like any other
                                                       ' float.
                                                       ShowRequest(request)
                                                   End Sub
            AddHandler explorer.ViewModeRequested, viewModeHandler
            SyncLock _explorerDetachByContent
                ' Indexer assignment replaces any earlier entry for the same content. The closure
                ' keeps both handler instances so RemoveHandler gets the exact delegates that were
                ' added.
                _explorerDetachByContent(content) = Sub()
                                                        RemoveHandler explorer.CloseRequested, closeHandler
                                                        RemoveHandler explorer.ViewModeRequested, viewModeHandler
                                                    End Sub
            End SyncLock
        End Sub

        ''' <summary>
        ''' The entry is taken and removed under the lock, but invoked after it is released, so a
        ''' second close of the same content finds nothing and detaches only once.
        ''' </summary>
        Private Sub DetachExplorer(content As DRAVOLIOFloatControlsContent)
            Dim detach As Action = Nothing
            SyncLock _explorerDetachByContent
                If _explorerDetachByContent.TryGetValue(content, detach) Then _explorerDetachByContent.Remove(content)
            End SyncLock
            If detach IsNot Nothing Then detach()
        End Sub

        Friend Function GetDefaultExplorerBoundsPx() As SKRect
            ' Default bounds are the current viewport shrunk by a DPI-scaled margin.
            Dim viewport = _rootHost.GetSurfaceViewportPx(0.0F)
            Return GetDefaultExplorerBoundsPx(viewport)
        End Function

        Friend Function GetDefaultExplorerBoundsPx(availableBoundsPx As SKRect) As SKRect
            ' A viewport 1 pixel wide or narrower, or 1 pixel tall or shorter, yields
            ' SKRect.Empty, which callers treat as having no bounds.
            If Not IsUsableRect(availableBoundsPx) Then Return SKRect.Empty

            Dim dpi = SafeDpi(_rootHost.GetDpi())
            ' Example: DPI 1.5 gives an inset of 48, so a viewport of 0,0,800,600 becomes
            ' 48,48,752,552.
            Dim inset = 32.0F * dpi
            Dim left = availableBoundsPx.Left + inset
            Dim top = availableBoundsPx.Top + inset
            Dim right = availableBoundsPx.Right - inset
            Dim bottom = availableBoundsPx.Bottom - inset
            ' When the inset would leave 1 pixel or less, the whole available area is returned.
            ' Example: width 90 at DPI 1.5 gives left 48 and right 42.
            If right <= left + 1.0F OrElse bottom <= top + 1.0F Then Return availableBoundsPx
            Return New SKRect(left, top, right, bottom)
        End Function

        Private Function ResolveInitialBoundsPx(boundsPx As SKRect) As SKRect
            ' Caller bounds win only when they pass IsUsableRect; otherwise the viewport default
            ' is used, which may itself be empty.
            If IsUsableRect(boundsPx) Then Return boundsPx
            Return GetDefaultExplorerBoundsPx()
        End Function

        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            ' Usable means not empty and more than 1 pixel on both axes, so degenerate sizes are
            ' treated as absent.
            Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function

        Private Shared Function SafeDpi(value As Single) As Single
            ' A zero, negative, NaN or infinite DPI falls back to 1, so the inset is never scaled
            ' by an unusable value.
            Return If(value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value), 1.0F, value)
        End Function

        Private Shared Function ComposeExplorerClosedCallback(onClosed As Action(Of DRAVOLIOFloatClosedEventArgs),
                                                              onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult),
                                                              onCancelled As Action) As Action(Of DRAVOLIOFloatClosedEventArgs)
            ' Returns Nothing when no callback is given, so the request carries no close handler
            ' at all.
            If onClosed Is Nothing AndAlso onAccepted Is Nothing AndAlso onCancelled Is Nothing Then Return Nothing
            Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                       ' onClosed always runs first. Then exactly one of onAccepted or onCancelled
                       ' runs; onCancelled also covers an accepted close whose result is not an
                       ' explorer result.
                       If onClosed IsNot Nothing Then onClosed(args)
                       Dim result = TryGetAcceptedExplorerResult(args)
                       If result IsNot Nothing Then
                           If onAccepted IsNot Nothing Then onAccepted(result)
                       ElseIf onCancelled IsNot Nothing Then
                           onCancelled()
                       End If
                   End Sub
        End Function

        ''' <summary>
        ''' Yields a result only for an accepted close whose value is a
        ''' DRAVOLIOFileExplorerFloatResult; any other case gives Nothing.
        ''' </summary>
        Private Shared Function TryGetAcceptedExplorerResult(args As DRAVOLIOFloatClosedEventArgs) As DRAVOLIOFileExplorerFloatResult
            If args Is Nothing Then Return Nothing
            If Not args.WasAccepted Then Return Nothing
            If args.Result Is Nothing OrElse args.Result.Value Is Nothing Then Return Nothing
            Return TryCast(args.Result.Value, DRAVOLIOFileExplorerFloatResult)
        End Function

        ''' <summary>
        ''' Adapts a parameterless callback by ignoring the close args; Nothing stays Nothing.
        ''' </summary>
        Private Shared Function ToClosedCallback(callback As Action) As Action(Of DRAVOLIOFloatClosedEventArgs)
            If callback Is Nothing Then Return Nothing
            Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                       callback()
                   End Sub
        End Function

        ''' <summary>
        ''' Example: "  Docs  " becomes "Docs", and Nothing or "   " becomes DefaultOwnerKey.
        ''' </summary>
        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            If String.IsNullOrWhiteSpace(ownerKey) Then Return DefaultOwnerKey
            Return ownerKey.Trim()
        End Function
    End Class
End Namespace
