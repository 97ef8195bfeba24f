' Keeps an ordered list of root controls and manages what they need while they belong to the
' layer: admission checks, parent links to an optional owner control, focus forwarding, runtime
' services, and attachment to a theme host, all undone in reverse on removal, clear or dispose.
' Keyboard input goes to the focused control through a routing service, and pointer input is
' converted from client to surface pixels and sent to a captured, hit-tested or hot control.
' Rendering walks a cached snapshot of the list in order, so later items draw over earlier ones.
' Invalidation requests pass through an update-depth counter and a reentrancy flag, and a version
' counter lets each pointer handler report whether it requested a repaint. Hot, captured and
' focused references are checked again before most input and each render, and are cleared when the
' host changes or their control leaves the layer.
Option Strict On

Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    ''' <summary>
    ''' - Owns a list of top-level child controls and presents a coordinate-correct input target.
    ''' - Forwards pointer events using SURFACE coordinates (device px, Y-down).
    ''' </summary>
    Friend NotInheritable Class ControlsLayer
        Implements IDisposable

        ''' <summary>
        ''' Root controls in z-order: Render draws them from first to last, so the last item is
        ''' topmost, and BringToFront moves a root to the end.
        ''' </summary>
        Private ReadOnly _items As New List(Of DRAVOLIOControlBase)
        ''' <summary>
        ''' Set by every list mutation through MarkSnapshotDirty; GetSnapshot rebuilds the cached
        ''' array only while this is True.
        ''' </summary>
        Private _snapshotDirty As Boolean = True
        ''' <summary>
        ''' Shared by every caller of GetSnapshot until the next mutation, so callers must not write
        ''' into it; MarkSnapshotDirty swaps it for an empty array so an outdated copy is never
        ''' handed out.
        ''' </summary>
        Private _snapshotCache As DRAVOLIOControlBase() = Array.Empty(Of DRAVOLIOControlBase)()

        ' -------------------------
        ' Lifecycle / coordination
        ' -------------------------
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Creates a layer coordinator that requests rendering through the provided callback.
        ''' </summary>
        Friend Sub New(invalidate As Action)
            ' Without an owner, roots are not given a parent, and GetOwningRoot climbs all the way
            ' to a control's topmost ancestor.
            _invalidate = invalidate
        End Sub

        ''' <summary>
        ''' With an owner, Add gives parentless roots this owner as parent, and GetOwningRoot stops
        ''' climbing at the owner, so the layer can sit inside another control's tree.
        ''' </summary>
        Friend Sub New(invalidate As Action, ownerControl As DRAVOLIOControlBase)
            _invalidate = invalidate
            _ownerControl = ownerControl
        End Sub

        Friend Sub Add(ctrl As DRAVOLIOControlBase)
            ' Calls on a disposed layer are ignored rather than thrown, and a null control throws.
            If _disposed Then Return
            If ctrl Is Nothing Then Throw New ArgumentNullException(NameOf(ctrl))

            ' Adding a control that is already a root is a no-op, with no second binding and no
            ' invalidation.
            If _items.Contains(ctrl) Then Return

            ' Runs over the whole subtree before anything changes, so a rejected tree leaves the
            ' list, parents and bindings untouched.
            ValidateControlTreeForAdmission(ctrl)

            If _ownerControl IsNot Nothing Then
                If ctrl.ParentControlInternal Is Nothing Then
                    ctrl.SetParentControlInternal(_ownerControl)
                ElseIf Not ReferenceEquals(ctrl.ParentControlInternal, _ownerControl) Then
                    ' This throw also happens before the list changes; a control already parented
                    ' to this owner is accepted as is.
                    Throw New InvalidOperationException("Child layer control already belongs to another parent.")
                End If
            End If

            _items.Add(ctrl)
            MarkSnapshotDirty()

            ' Install focus forwarding early so the entire subtree is bound before any attach or focus logic runs.
            InstallFocusRequestTree(ctrl)
            ' Binds whatever services the layer holds now, which may be Nothing until
            ' SetRuntimeServices is called.
            BindRuntimeServicesTree(ctrl, _runtimeServices)

            ' If the host is already attached, attach the new control immediately.
            ' Otherwise, SetHost will attach the entire tree later.
            If _host IsNot Nothing Then
                AttachControlTree(ctrl)
            End If

            RequestInvalidate()
        End Sub

        Friend Sub Remove(ctrl As DRAVOLIOControlBase)
            If _disposed Then Return
            If ctrl Is Nothing Then Return
            If Not _items.Contains(ctrl) Then Return

            ' Nothing when no host is set or the host fails; the capture and hot-tracking services
            ' then receive a Nothing context.
            Dim ctx = TryGetContext()

            ' Capture, hot and focus are released when they point at the removed control or
            ' anything beneath it, before its bindings are torn down.
            If IsSelfOrDescendantOf(_captured, ctrl) Then CancelPointerCapture(ctx)
            If IsSelfOrDescendantOf(_hot, ctrl) Then SetHotControl(ctx, Nothing, invalidate:=False)
            If IsSelfOrDescendantOf(_focusedControl, ctrl) Then SetFocusedControl(Nothing)

            ' Undoes Add in reverse: focus forwarding and services are unbound, then the tree is
            ' detached from the host if one is set.
            UninstallFocusRequestTree(ctrl)
            BindRuntimeServicesTree(ctrl, Nothing)
            If _host IsNot Nothing Then
                DetachControlTree(ctrl)
            End If

            ' The parent link is cleared only when it is this layer's owner, so a parent set by
            ' other code is left alone.
            If _ownerControl IsNot Nothing AndAlso ReferenceEquals(ctrl.ParentControlInternal, _ownerControl) Then
                ctrl.SetParentControlInternal(Nothing)
            End If

            _items.Remove(ctrl)
            MarkSnapshotDirty()

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Removes a child and disposes it through the canonical layer-owned lifecycle.
        ''' </summary>
        Friend Sub RemoveAndDispose(ctrl As DRAVOLIOControlBase)
            ' Disposal happens whether or not the control is currently in the list; Remove runs
            ' only when it is.
            If _disposed Then Return
            If ctrl Is Nothing Then Return

            If _items.Contains(ctrl) Then
                Remove(ctrl)
            End If

            DisposeOwnedControl(ctrl, "ControlsLayer.RemoveAndDispose")
        End Sub

        Friend Sub Clear()
            ' Clears every root without disposing any of them; ClearAndDispose adds disposal.
            If _disposed Then Return

            Dim ctx = TryGetContext()
            ' Transient state goes first, so no hot, captured or focused reference outlives the
            ' roots being released.
            ClearTransientState(ctx)

            ' Reset services + detach
            For Each c In _items
                If c Is Nothing Then Continue For
                UninstallFocusRequestTree(c)
                BindRuntimeServicesTree(c, Nothing)
                If _host IsNot Nothing Then
                    DetachControlTree(c)
                End If
            Next

            ' A second pass, done only when an owner exists, drops parent links that point at the
            ' owner after all trees have been unbound and detached.
            If _ownerControl IsNot Nothing Then
                For Each c In _items
                    If c Is Nothing Then Continue For
                    If ReferenceEquals(c.ParentControlInternal, _ownerControl) Then
                        c.SetParentControlInternal(Nothing)
                    End If
                Next
            End If

            _items.Clear()
            MarkSnapshotDirty()
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Disposes every child currently owned by this layer, then clears the layer.
        ''' </summary>
        Friend Sub ClearAndDispose()
            If _disposed Then Return

            ' Copied before Clear empties the list, so each root is disposed only after it has
            ' been unbound, detached and unparented.
            Dim snapshot = _items.ToArray()
            Clear()

            For Each c In snapshot
                DisposeOwnedControl(c, "ControlsLayer.ClearAndDispose")
            Next
        End Sub

        ' -------------------------
        ' Ordering
        ' -------------------------
        Friend Sub BringToFront(ctrl As DRAVOLIOControlBase)
            ' Accepts any control in a root's tree, not only roots. With items [A, B, C], calling
            ' it for a child of A gives [B, C, A]; a control that is already last or not owned
            ' changes nothing and requests no repaint.
            If _disposed Then Return
            If ctrl Is Nothing Then Return

            Dim root = GetOwningRoot(ctrl)
            If root Is Nothing Then Return

            Dim idx = _items.IndexOf(root)
            If idx < 0 OrElse idx = _items.Count - 1 Then Return

            _items.RemoveAt(idx)
            _items.Add(root)
            MarkSnapshotDirty()
            RequestInvalidate()
        End Sub

        Friend ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend Function GetSnapshot() As DRAVOLIOControlBase()
            ' A disposed layer always yields an empty array, so render and tree walks do nothing
            ' after Dispose.
            If _disposed Then Return Array.Empty(Of DRAVOLIOControlBase)()
            If _snapshotDirty OrElse _snapshotCache Is Nothing Then
                _snapshotCache = _items.ToArray()
                _snapshotDirty = False
            End If

            Return _snapshotCache
        End Function

        ''' <summary>
        ''' Asks each root in snapshot order and stops at the first one that reports native control
        ''' hosts.
        ''' </summary>
        Friend Function MayContainWinFormsNativeControlHostsInternal() As Boolean
            If _disposed Then Return False

            For Each item In GetSnapshot()
                If item Is Nothing Then Continue For
                If item.MayContainWinFormsNativeControlHostsInternal() Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Besides dropping the cached array, tells the owner that its cached view of native
        ''' control hosts is outdated, because the set of roots has changed.
        ''' </summary>
        Private Sub MarkSnapshotDirty()
            _snapshotDirty = True
            _snapshotCache = Array.Empty(Of DRAVOLIOControlBase)()
            If _ownerControl IsNot Nothing Then
                _ownerControl.MarkNativeHostContainmentDirtyInternal()
            End If
        End Sub

        ''' <summary>
        ''' The version is bumped on every request, even when the callback is deferred, missing or
        ''' already running, so it counts requests rather than repaints. Inside an update block
        ''' three Adds raise it by three with no callback, and the final EndUpdateInternal raises it
        ''' once more and runs the callback once.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _disposed Then Return
            _visualInvalidationVersion += 1
            If _updateDepth > 0 Then
                _invalidateDeferred = True
                Return
            End If
            RequestInvalidateCore()
        End Sub

        ''' <summary>
        ''' Requests a visual refresh through the injected invalidation callback.
        ''' </summary>
        Private Sub RequestInvalidateCore()
            ' Requests made while the callback is still running return at once because of the
            ' pending flag, so a callback that triggers another invalidation cannot recurse.
            If _disposed Then Return
            If _invalidate Is Nothing OrElse _invalidatePending Then Return

            _invalidatePending = True
            Try
                ' Exceptions from the callback are logged for diagnostics only, so a failing
                ' repaint request does not break the input or list operation that asked for it.
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "RequestInvalidateCore")
            Finally
                _invalidatePending = False
            End Try
        End Sub

        Private Function TryGetContext() As JalriRexContext
            ' Catches host failures so that teardown paths such as Remove and Dispose can proceed
            ' without a context.
            If _host Is Nothing Then Return Nothing
            Try
                Return _host.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "TryGetContext")
                Return Nothing
            End Try

        End Function

        Private Shared Function NormalizeDpi(dpi As Single) As Single
            ' Used as a coordinate multiplier: zero, negative, NaN or infinite values become 1,
            ' and others are rounded to two decimals, so 1.2549 becomes 1.25.
            If dpi <= 0 OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then Return 1.0F
            Return CSng(Math.Round(dpi, 2))
        End Function

        Private Shared Function ToSurfacePx(ctx As JalriRexContext, ptClientPx As SKPoint) As SKPoint
            ' With a factor of 1.5 the client point (100, 40) becomes the surface point (150, 60).
            Dim dpi = NormalizeDpi(ctx.Dpi)
            Return New SKPoint(ptClientPx.X * dpi, ptClientPx.Y * dpi)
        End Function

        Friend Sub SetInvalidate(invalidate As Action)
            If _disposed Then Return
            ' Replaces the callback without requesting a repaint; passing Nothing makes every
            ' later request a silent no-op apart from the version bump.
            _invalidate = invalidate
        End Sub

        Friend Sub BeginUpdateInternal()
            If _disposed Then Return
            ' Nests: each call needs a matching EndUpdateInternal, and only the outermost end
            ' flushes deferred work.
            _updateDepth += 1
        End Sub

        Friend Sub EndUpdateInternal()
            ' Extra end calls beyond zero depth are ignored, so the depth never goes negative.
            If _disposed OrElse _updateDepth <= 0 Then Return
            _updateDepth -= 1
            If _updateDepth = 0 AndAlso _invalidateDeferred Then
                _invalidateDeferred = False
                ' Goes through RequestInvalidate again, so the flush itself raises the version
                ' once and then invokes the callback.
                RequestInvalidate()
            End If
        End Sub

        ' Requests a host refresh for a nested control that changed visual state.
        Friend Sub RequestVisualUpdateInternal()
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Gets the monotonic visual invalidation version.
        ''' </summary>
        Friend ReadOnly Property VisualInvalidationVersionInternal As Integer
            Get
                ' Pointer handlers compare this value before and after their work to tell the
                ' caller whether anything asked for a repaint.
                Return _visualInvalidationVersion
            End Get
        End Property

        Friend Sub SetFocusForwarder(forwarder As Action(Of DRAVOLIOControlBase))
            If _disposed Then Return
            ' Passing Nothing makes ResolveFocusForwarder fall back to this layer's FocusControl.
            _focusForwarder = forwarder

            For Each c In _items
                If c Is Nothing Then Continue For
                ' Reinstalls on every current root so already-added trees use the new forwarder;
                ' later Adds pick it up through ResolveFocusForwarder.
                InstallFocusRequestTree(c)
            Next
        End Sub

        ''' <summary>
        ''' Publishes the canonical runtime service graph to the entire child tree.
        ''' </summary>
        Friend Sub SetRuntimeServices(runtimeServices As DRAVOLIOControlRuntimeServices)
            If _disposed Then Return
            ' Publishing the same instance again is a no-op, which avoids rebinding every tree.
            If ReferenceEquals(_runtimeServices, runtimeServices) Then Return
            _runtimeServices = runtimeServices

            For Each c In _items
                If c Is Nothing Then Continue For
                BindRuntimeServicesTree(c, _runtimeServices)
            Next
        End Sub

        Friend Sub InvalidateLayoutSlotsInternal()
            If _disposed Then Return

            ' Walks the snapshot rather than the list, so a layout invalidation that changes the
            ' roots does not disturb this loop.
            For Each child In GetSnapshot()
                InvalidateControlLayoutSlotTree(child)
            Next
        End Sub

        Private Shared Sub InvalidateControlLayoutSlotTree(control As DRAVOLIOControlBase)
            If control Is Nothing Then Return

            ' Each node is invalidated first, then its nested children, then any child layer,
            ' which recurses through the child layer's own roots.
            control.InvalidateLayoutSlotInternal()

            For Each nestedChild In control.GetChildrenSnapshotInternal()
                InvalidateControlLayoutSlotTree(nestedChild)
            Next

            If control.HasChildLayerInternal() Then
                control.ChildLayerInternal.InvalidateLayoutSlotsInternal()
            End If
        End Sub

        Friend Sub SetHost(host As ThemeHost)
            If _disposed Then Return
            If ReferenceEquals(_host, host) Then Return

            ' The context is taken from the old host before the field changes, so capture and hot
            ' state are released against the host that created them.
            Dim ctx = TryGetContext()
            ClearTransientState(ctx)

            ' Detach existing tree from old host.
            If _host IsNot Nothing Then
                ' Detaches every tree from the old host before any is attached to the new one;
                ' setting Nothing detaches only.
                For Each c In _items
                    If c Is Nothing Then Continue For
                    DetachControlTree(c)
                Next
            End If

            _host = host

            ' Attach entire tree to the new host.
            If _host IsNot Nothing Then
                For Each c In _items
                    If c Is Nothing Then Continue For
                    AttachControlTree(c)
                Next
            End If

            RequestInvalidate()
        End Sub

        Private Shared Sub ValidateControlTreeForAdmission(ctrl As DRAVOLIOControlBase)
            If ctrl Is Nothing Then Return
            ' Checks each node of the subtree before admission and stops at the first failure,
            ' naming the control type and adding the validation message when there is one.
            If Not ctrl.HasArchitectureContract Then
                Throw New InvalidOperationException(
                    "Control failed construction-time architecture probe before admission: " &
                    ctrl.GetType().FullName &
                    If(String.IsNullOrWhiteSpace(ctrl.ArchitectureValidationMessage),
                       String.Empty,
                       " - " & ctrl.ArchitectureValidationMessage))
            End If
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.AdmitComponentOrThrow(ctrl)

            For Each child In ctrl.GetChildrenSnapshotInternal()
                If child Is Nothing Then Continue For
                ValidateControlTreeForAdmission(child)
            Next
        End Sub

        Private Sub AttachControlTree(ctrl As DRAVOLIOControlBase)
            ' The layer's own RequestInvalidate is handed to the trees, so their repaint requests
            ' share the same update-depth deferral and reentrancy guard.
            DRAVOLIOControlsTreeLifecycleService.AttachControlTree(
                ctrl,
                _host,
                AddressOf RequestInvalidate,
                ResolveFocusForwarder(),
                _runtimeServices)
        End Sub

        Private Sub DetachControlTree(ctrl As DRAVOLIOControlBase)
            DRAVOLIOControlsTreeLifecycleService.DetachControlTree(ctrl)
        End Sub

        Private Sub InstallFocusRequestTree(ctrl As DRAVOLIOControlBase)
            DRAVOLIOControlsTreeLifecycleService.InstallFocusRequestTree(ctrl, ResolveFocusForwarder())
        End Sub

        Private Sub UninstallFocusRequestTree(ctrl As DRAVOLIOControlBase)
            DRAVOLIOControlsTreeLifecycleService.UninstallFocusRequestTree(ctrl)
        End Sub

        Private Sub BindRuntimeServicesTree(ctrl As DRAVOLIOControlBase, runtimeServices As DRAVOLIOControlRuntimeServices)
            DRAVOLIOControlsTreeLifecycleService.BindRuntimeServicesTree(ctrl, runtimeServices)
        End Sub

        ''' <summary>
        ''' Disposes one control instance owned by this layer while containing teardown faults locally.
        ''' </summary>
        Private Shared Sub DisposeOwnedControl(ctrl As DRAVOLIOControlBase, boundaryName As String)
            If ctrl Is Nothing Then Return

            Try
                ' Exceptions are logged as cleanup faults and swallowed, so one failing control
                ' does not stop the loops in ClearAndDispose and Dispose from disposing the rest.
                ctrl.Dispose()
            Catch ex As Exception
                ' A Nothing boundary name falls back to a fixed label.
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, If(boundaryName, "ControlsLayer.OwnedControlDispose"), "DisposeOwnedControl")
            End Try
        End Sub

        Private Function ResolveFocusForwarder() As Action(Of DRAVOLIOControlBase)
            ' A forwarder installed by the host wins; otherwise focus requests from controls go
            ' straight to this layer's FocusControl.
            If _focusForwarder IsNot Nothing Then Return _focusForwarder
            Return AddressOf FocusControl
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Runs the same release steps as Clear for each root, empties the list, disposes each
            ' root, then drops every external reference; the disposed flag is set last, so the
            ' helpers above still run normally during teardown. No repaint is requested.
            If _disposed Then Return
            Dim ctx = TryGetContext()
            Dim snapshot = _items.ToArray()

            ClearTransientState(ctx)

            ' Detach the full control tree so every nested service reference is released together.
            For Each c In snapshot
                If c Is Nothing Then Continue For
                UninstallFocusRequestTree(c)
                BindRuntimeServicesTree(c, Nothing)
                If _host IsNot Nothing Then
                    DetachControlTree(c)
                End If
                If _ownerControl IsNot Nothing AndAlso ReferenceEquals(c.ParentControlInternal, _ownerControl) Then
                    c.SetParentControlInternal(Nothing)
                End If
            Next

            _items.Clear()
            MarkSnapshotDirty()

            ' Dispose the tree top-down instead of depending on parent disposal cascades.
            For Each c In snapshot
                DisposeOwnedControl(c, "ControlsLayer.Dispose")
            Next

            ' Dropping the callback and host means nothing the disposed controls do afterwards can
            ' reach the host through this layer.
            _invalidate = Nothing
            _host = Nothing
            _focusForwarder = Nothing
            _runtimeServices = Nothing
            _disposed = True
        End Sub

        ' ----------------------------
        ' Keyboard input
        ' ----------------------------
        Friend Function KeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' A disposed layer or missing context reports the key as not handled.
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ' A focused control that has become hidden, disabled or unowned is dropped first, so
            ' the routing chain starts from a valid control or from Nothing.
            ValidateTransientState(ctx)
            Return DRAVOLIOControlsKeyboardRoutingService.RouteKeyDownChain(ctx, _focusedControl, keyCode)
        End Function

        Friend Function KeyUp(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ValidateTransientState(ctx)
            Return DRAVOLIOControlsKeyboardRoutingService.RouteKeyUpChain(ctx, _focusedControl, keyCode)
        End Function

        Friend Function TextInput(ctx As JalriRexContext, text As String) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False
            ' Null or empty text is reported as not handled before any state is checked.
            If String.IsNullOrEmpty(text) Then Return False

            ValidateTransientState(ctx)
            Return DRAVOLIOControlsKeyboardRoutingService.RouteTextInputChain(ctx, _focusedControl, text)
        End Function

        Friend Function Win32ImeMessage(ctx As JalriRexContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ValidateTransientState(ctx)
            ' The raw window message fields are passed through unchanged to the routing service
            ' along with the focused control.
            Return DRAVOLIOControlsKeyboardRoutingService.RouteWin32ImeMessageChain(ctx, _focusedControl, hwnd, message, wParam, lParam)
        End Function

        Friend Sub HostLostFocus(ctx As JalriRexContext)
            If _disposed Then Return
            If ctx Is Nothing Then Return

            ' Order matters: capture is cancelled and hot tracking cleared first, then the focused
            ' control is told, then focus is cleared, with one repaint request at the end.
            ValidateTransientState(ctx)
            CancelPointerCapture(ctx)

            If _hot IsNot Nothing Then
                SetHotControl(ctx, Nothing, invalidate:=False)
            End If

            If _focusedControl IsNot Nothing Then
                Try
                    ' Exceptions from the focused control are logged and swallowed so focus is
                    ' still cleared afterwards.
                    _focusedControl.HostLostFocusInternal(ctx)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "HostLostFocus")
                End Try
            End If

            SetFocusedControl(Nothing)
            RequestInvalidate()
        End Sub

        Friend Sub FocusControl(ctrl As DRAVOLIOControlBase)
            If _disposed Then Return
            ' Nothing is allowed and clears focus; a control outside this layer's trees is ignored
            ' silently.
            If ctrl IsNot Nothing AndAlso Not IsOwnedByThisLayer(ctrl) Then Return

            SetFocusedControl(ctrl)
            RequestInvalidate()
        End Sub

        ' ----------------------------
        ' Routing eligibility
        ' ----------------------------
        Private Shared Function HasVisibleAncestorChain(c As DRAVOLIOControlBase) As Boolean
            ' Climbs the parent chain, which for roots with an owner continues through the owner
            ' and its ancestors, so a hidden owner hides every root.
            Dim current = c
            While current IsNot Nothing
                If Not current.Visible Then Return False
                current = current.ParentControlInternal
            End While
            Return True
        End Function

        Private Shared Function HasEnabledAncestorChain(c As DRAVOLIOControlBase) As Boolean
            ' Same climb as the visibility check, for the Enabled flag; one disabled ancestor
            ' disables the whole subtree for input.
            Dim current = c
            While current IsNot Nothing
                If Not current.Enabled Then Return False
                current = current.ParentControlInternal
            End While
            Return True
        End Function

        Private Shared Function IsInteractive(c As DRAVOLIOControlBase) As Boolean
            If c Is Nothing Then Return False
            If Not HasVisibleAncestorChain(c) Then Return False
            If Not HasEnabledAncestorChain(c) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Only visibility counts here, so disabled controls are still drawn but never get input or
        ''' focus.
        ''' </summary>
        Private Shared Function IsRenderable(c As DRAVOLIOControlBase) As Boolean
            If c Is Nothing Then Return False
            If Not HasVisibleAncestorChain(c) Then Return False
            Return True
        End Function

        Private Shared Function AcceptsPointerRouting(c As DRAVOLIOControlBase) As Boolean
            If c Is Nothing Then Return False
            ' Lets a visible, enabled control opt out of pointer routing while still taking part
            ' in focus and rendering.
            Return Not c.ExcludeFromPointerRoutingInternal()
        End Function

        Private Function IsOwnedByThisLayer(c As DRAVOLIOControlBase) As Boolean
            If c Is Nothing Then Return False
            Return GetOwningRoot(c) IsNot Nothing
        End Function

        Private Function GetOwningRoot(c As DRAVOLIOControlBase) As DRAVOLIOControlBase
            ' With owner O, root R whose parent is O, and K a child of R, the climb from K stops
            ' at R because R's parent is O, and R is returned if it is in the list. Without an
            ' owner the climb goes to the topmost ancestor, and Nothing is returned when that is
            ' not a root here.
            If c Is Nothing Then Return Nothing

            Dim current = c
            If _ownerControl IsNot Nothing Then
                While current.ParentControlInternal IsNot Nothing AndAlso Not ReferenceEquals(current.ParentControlInternal, _ownerControl)
                    current = current.ParentControlInternal
                End While
                If _items.Contains(current) Then Return current
                Return Nothing
            End If

            While current.ParentControlInternal IsNot Nothing
                current = current.ParentControlInternal
            End While

            If _items.Contains(current) Then Return current
            Return Nothing
        End Function

        Private Function CanStayFocused(c As DRAVOLIOControlBase) As Boolean
            ' The condition focus must meet at all times: owned by this layer, visible and enabled
            ' through all ancestors, and wanting keyboard focus.
            If c Is Nothing Then Return False
            If Not IsOwnedByThisLayer(c) Then Return False
            If Not IsInteractive(c) Then Return False
            If Not c.WantsKeyboardFocusInternal() Then Return False
            Return True
        End Function

        Private Function CanRoutePointerTo(c As DRAVOLIOControlBase) As Boolean
            ' The condition hot, captured and hit-tested controls must meet: owned, visible and
            ' enabled through all ancestors, and not excluded from pointer routing.
            If c Is Nothing Then Return False
            If Not IsOwnedByThisLayer(c) Then Return False
            If Not IsInteractive(c) Then Return False
            If Not AcceptsPointerRouting(c) Then Return False
            Return True
        End Function

        Private Function HitTestTopPointerEnabled(ctx As JalriRexContext, ptSurfacePx As SKPoint) As DRAVOLIOControlBase
            ' Passes the live list, not the snapshot, along with CanRoutePointerTo as the filter
            ' for eligible controls.
            Return DRAVOLIOControlsHitTestService.HitTestTopPointerEnabled(_items, ctx, ptSurfacePx, AddressOf CanRoutePointerTo)
        End Function

        Friend Function HitTestTopPointerEnabledForService(ctx As JalriRexContext, ptSurfacePx As SKPoint) As DRAVOLIOControlBase
            ' Exposes the same filtered hit test to collaborating services without exposing the
            ' list.
            Return HitTestTopPointerEnabled(ctx, ptSurfacePx)
        End Function

        ' ----------------------------
        ' Transient state (hot / capture / focus)
        ' ----------------------------
        Private Sub SetHotControl(ctx As JalriRexContext, ctrl As DRAVOLIOControlBase, invalidate As Boolean)
            ' The invalidate flag and this layer's RequestInvalidate are passed to the
            ' hot-tracking service along with the current hot reference.
            DRAVOLIOControlsHotTrackingService.SetHotControl(_hot, ctx, ctrl, invalidate, AddressOf RequestInvalidate)
        End Sub

        Private Sub SetCapturedControl(ctrl As DRAVOLIOControlBase)
            ' The capture service receives the same eligibility rule used for pointer routing.
            DRAVOLIOControlsCaptureService.SetCapturedControl(_captured, ctrl, AddressOf CanRoutePointerTo)
        End Sub

        Private Sub CancelPointerCapture(ctx As JalriRexContext)
            DRAVOLIOControlsCaptureService.CancelPointerCapture(_captured, ctx)
        End Sub

        Private Sub SetFocusedControlFromPointer(ctrl As DRAVOLIOControlBase)
            ' A press on a control that cannot hold focus, or that does not want focus from the
            ' pointer, clears focus rather than keeping the focus it had.
            If ctrl Is Nothing Then
                SetFocusedControl(Nothing)
                Return
            End If

            If Not CanStayFocused(ctrl) Then
                SetFocusedControl(Nothing)
                Return
            End If

            If Not ctrl.WantsPointerFocusInternal() Then
                SetFocusedControl(Nothing)
                Return
            End If

            SetFocusedControl(ctrl)
        End Sub

        Private Sub SetFocusedControl(ctrl As DRAVOLIOControlBase)
            ' CanStayFocused is handed to the focus service as the rule any new focus target must
            ' meet.
            DRAVOLIOControlsFocusService.SetFocusedControl(_focusedControl, ctrl, AddressOf CanStayFocused)
        End Sub

        Private Sub ClearTransientState(ctx As JalriRexContext)
            ' Capture is released first, then hot tracking without its own repaint, then focus.
            CancelPointerCapture(ctx)
            SetHotControl(ctx, Nothing, invalidate:=False)
            SetFocusedControl(Nothing)
        End Sub

        Private Sub ValidateTransientState(ctx As JalriRexContext)
            ' Each reference is checked on its own, so a hidden hot control is dropped while a
            ' valid focus elsewhere is kept.
            If _hot IsNot Nothing AndAlso Not CanRoutePointerTo(_hot) Then
                SetHotControl(ctx, Nothing, invalidate:=False)
            End If

            If _captured IsNot Nothing AndAlso Not CanRoutePointerTo(_captured) Then
                CancelPointerCapture(ctx)
            End If

            If _focusedControl IsNot Nothing AndAlso Not CanStayFocused(_focusedControl) Then
                SetFocusedControl(Nothing)
            End If
        End Sub

        Private Shared Function IsSelfOrDescendantOf(candidate As DRAVOLIOControlBase, possibleAncestor As DRAVOLIOControlBase) As Boolean
            ' Walks up parent links from the candidate; returns True when the candidate is the
            ' ancestor itself.
            If candidate Is Nothing OrElse possibleAncestor Is Nothing Then Return False

            Dim current = candidate
            While current IsNot Nothing
                If ReferenceEquals(current, possibleAncestor) Then Return True
                current = current.ParentControlInternal
            End While

            Return False
        End Function

        ' ----------------------------
        ' Pointer input (Surface space)
        ' ----------------------------
        Friend Function MouseMove(ctx As JalriRexContext, ptClientPx As SKPoint) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ' Client coordinates are scaled to surface pixels; callers that already hold surface
            ' pixels use MouseMoveSurface directly.
            Dim ptSurface = ToSurfacePx(ctx, ptClientPx)
            Return MouseMoveSurface(ctx, ptSurface)
        End Function

        Friend Function MouseMoveSurface(ctx As JalriRexContext, ptSurface As SKPoint) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ' Taken before validation, so repaints caused by dropping invalid state also count
            ' toward the returned value.
            Dim versionBefore = _visualInvalidationVersion
            ValidateTransientState(ctx)

            ' While a capture is active every move goes to the captured control, and hot tracking
            ' is frozen until release.
            If _captured IsNot Nothing Then
                If CanRoutePointerTo(_captured) Then
                    _captured.MouseMoveInternal(ctx, ptSurface)
                Else
                    ' A capture whose control has become ineligible is cancelled instead of
                    ' receiving the move.
                    CancelPointerCapture(ctx)
                End If
                Return _visualInvalidationVersion <> versionBefore
            End If

            Dim hit = HitTestTopPointerEnabled(ctx, ptSurface)
            ' The hot control changes only when the topmost eligible control under the point
            ' differs, and that change requests a repaint.
            If Not ReferenceEquals(_hot, hit) Then
                SetHotControl(ctx, hit, invalidate:=True)
            End If

            If _hot IsNot Nothing Then
                _hot.MouseMoveInternal(ctx, ptSurface)
            End If

            Return _visualInvalidationVersion <> versionBefore
        End Function

        Friend Function MouseLeave(ctx As JalriRexContext) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            Dim versionBefore = _visualInvalidationVersion
            ValidateTransientState(ctx)

            ' Hot tracking is cleared with a repaint; capture and focus are left as they are when
            ' the pointer leaves.
            If _hot IsNot Nothing Then
                SetHotControl(ctx, Nothing, invalidate:=True)
            End If

            Return _visualInvalidationVersion <> versionBefore
        End Function

        Friend Function MouseDown(ctx As JalriRexContext, ptClientPx As SKPoint, button As Integer) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ' Same scaling as MouseMove before the surface-space handler runs.
            Dim ptSurface = ToSurfacePx(ctx, ptClientPx)
            Return MouseDownSurface(ctx, ptSurface, button)
        End Function

        Friend Function MouseDownSurface(ctx As JalriRexContext, ptSurface As SKPoint, button As Integer) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            Dim versionBefore = _visualInvalidationVersion
            ValidateTransientState(ctx)
            ' Any capture still active from an earlier press is cancelled before the hit test, so
            ' a new press never inherits it.
            CancelPointerCapture(ctx)

            Dim hit = HitTestTopPointerEnabled(ctx, ptSurface)
            ' A press on empty space clears focus and hot state and always requests a repaint, so
            ' this branch always returns True.
            If hit Is Nothing Then
                SetFocusedControl(Nothing)
                SetHotControl(ctx, Nothing, invalidate:=False)
                RequestInvalidate()
                Return _visualInvalidationVersion <> versionBefore
            End If

            ' Focus is decided before the control sees the press, so its press handler already
            ' runs with focus set or cleared.
            SetFocusedControlFromPointer(hit)
            If Not ReferenceEquals(_hot, hit) Then
                SetHotControl(ctx, hit, invalidate:=False)
            End If

            Dim wantsCapture As Boolean = False
            Try
                ' The return value is the control's request for capture; an exception counts as no
                ' capture.
                wantsCapture = hit.MouseDownInternal(ctx, ptSurface, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ControlsLayer.MouseDownInternal", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "MouseDownSurface")
                wantsCapture = False
            End Try

            If wantsCapture Then
                SetCapturedControl(hit)
                ' Starting a capture always requests a repaint; declining it does not.
                RequestInvalidate()
            Else
                SetCapturedControl(Nothing)
            End If

            Return _visualInvalidationVersion <> versionBefore
        End Function

        Friend Function MouseUp(ctx As JalriRexContext, ptClientPx As SKPoint, button As Integer) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            Dim ptSurface = ToSurfacePx(ctx, ptClientPx)
            Return MouseUpSurface(ctx, ptSurface, button)
        End Function

        Friend Function MouseUpSurface(ctx As JalriRexContext, ptSurface As SKPoint, button As Integer) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            Dim versionBefore = _visualInvalidationVersion
            ValidateTransientState(ctx)

            Dim captured = _captured
            ' Capture is cleared before the release is delivered, so the captured control receives
            ' its button-up with no capture held.
            SetCapturedControl(Nothing)

            If captured IsNot Nothing Then
                If CanRoutePointerTo(captured) Then
                    ' A captured control that has become ineligible does not get the release, yet
                    ' the capture is still ended.
                    captured.MouseUpInternal(ctx, ptSurface, button)
                End If

                ' Hot tracking resumes from where the pointer is released, which may be a
                ' different control from the one that held capture.
                Dim hitAfterRelease = HitTestTopPointerEnabled(ctx, ptSurface)
                If Not ReferenceEquals(_hot, hitAfterRelease) Then
                    SetHotControl(ctx, hitAfterRelease, invalidate:=False)
                End If

                ' Releasing a capture always requests a repaint, so this branch always returns
                ' True.
                RequestInvalidate()
                Return _visualInvalidationVersion <> versionBefore
            End If

            Dim hit = HitTestTopPointerEnabled(ctx, ptSurface)
            If Not ReferenceEquals(_hot, hit) Then
                SetHotControl(ctx, hit, invalidate:=False)
            End If

            ' Without a capture, the release goes to the control now under the pointer, and a
            ' repaint is requested only when there is one.
            If _hot IsNot Nothing Then
                _hot.MouseUpInternal(ctx, ptSurface, button)
                RequestInvalidate()
            End If

            Return _visualInvalidationVersion <> versionBefore
        End Function

        Friend Function MouseWheel(ctx As JalriRexContext, ptClientPx As SKPoint, delta As Integer) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            Dim ptSurface = ToSurfacePx(ctx, ptClientPx)
            Return MouseWheelSurface(ctx, ptSurface, delta)
        End Function

        Friend Function MouseWheelSurface(ctx As JalriRexContext, ptSurface As SKPoint, delta As Integer) As Boolean
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ValidateTransientState(ctx)

            ' Tries targets in order: the captured control, then the topmost eligible control
            ' under the point, then the hot control. For example, if a captured control has become
            ' hidden, the wheel goes to whatever is under the pointer.
            Dim target = _captured
            If target Is Nothing OrElse Not CanRoutePointerTo(target) Then
                target = HitTestTopPointerEnabled(ctx, ptSurface)
            End If
            If target Is Nothing OrElse Not CanRoutePointerTo(target) Then
                target = _hot
            End If
            If target Is Nothing OrElse Not CanRoutePointerTo(target) Then Return False

            ' Returns False and requests no repaint when no eligible target exists or the target
            ' declines the wheel.
            If Not target.MouseWheelInternal(ctx, delta, ptSurface) Then Return False

            RequestInvalidate()
            Return True
        End Function

        ' ----------------------------
        ' Rendering
        ' ----------------------------
        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext)
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            ' Stale hot, capture or focus is dropped before drawing so controls render with
            ' current interaction state.
            ValidateTransientState(ctx)

            ' Iterating the cached array means list changes made by a control during render do not
            ' affect this pass.
            Dim snapshot = GetSnapshot()
            Dim viewportPx = ResolveViewportPx(canvas)

            For Each child In snapshot
                RenderControlTree(canvas, ctx, child, viewportPx)
            Next
        End Sub

        Private Sub RenderControlTree(canvas As SKCanvas, ctx As JalriRexContext, ctrl As DRAVOLIOControlBase, viewportPx As SKRect)
            If ctrl Is Nothing OrElse Not IsRenderable(ctrl) Then Return

            ' Layout slots hold logical units; with a factor of 2 the visual bounds (10, 10, 20,
            ' 20) become (20, 20, 40, 40) in pixels.
            Dim dpi = NormalizeDpi(ctx.Dpi)
            Dim slot As DRAVOLIOLayoutSlot = ctrl.LastLayoutSlotInternal
            Dim visualLogical = slot.VisualBounds
            Dim outerLogical = slot.OuterBounds
            Dim visualPx = New SKRect(visualLogical.Left * dpi, visualLogical.Top * dpi, visualLogical.Right * dpi, visualLogical.Bottom * dpi)
            Dim outerPx = New SKRect(outerLogical.Left * dpi, outerLogical.Top * dpi, outerLogical.Right * dpi, outerLogical.Bottom * dpi)

            ' Cull against the viewport only when the viewport is known.
            If viewportPx.Width > 0.5F AndAlso viewportPx.Height > 0.5F Then
                ' When a viewport is known, controls at most half a pixel wide or tall, or
                ' entirely outside it, are skipped together with their nested children and child
                ' layers.
                If visualPx.Width <= 0.5F OrElse visualPx.Height <= 0.5F OrElse Not RectsIntersect(visualPx, viewportPx) Then Return
            End If

            Dim clipLogical As SKRect? = ctrl.ClipBoundsLogicalInternal
            Dim clipPx = SKRect.Empty
            If clipLogical.HasValue Then
                Dim clipValue = clipLogical.Value
                clipPx = New SKRect(clipValue.Left * dpi, clipValue.Top * dpi, clipValue.Right * dpi, clipValue.Bottom * dpi)
                ' An optional logical clip is scaled like the bounds; a degenerate clip or one
                ' that misses the visual bounds skips the whole subtree.
                If clipPx.Width <= 0.5F OrElse clipPx.Height <= 0.5F OrElse Not RectsIntersect(visualPx, clipPx) Then Return
            End If

            ' The save count lets the Finally block undo the clip and any canvas changes the
            ' control makes, even when RenderInternal throws.
            Dim saveCount = canvas.Save()
            Try
                If clipLogical.HasValue Then
                    ' The clip is anti-aliased and intersected with the current clip, so it can
                    ' only shrink the drawable area.
                    canvas.ClipRect(clipPx, SKClipOperation.Intersect, True)
                End If
                ctrl.RenderInternal(canvas, ctx, outerPx)
            Catch ex As Exception
                ' Failures are keyed by control type, name and exception type so each distinct
                ' combination is logged once; a failing control's nested children and child layer
                ' are skipped for that frame.
                Dim failureKey = ctrl.GetType().FullName & "|" & If(ctrl.Name, String.Empty) & "|" & ex.GetType().FullName
                If Not _renderFailureLogged.Contains(failureKey) Then
                    _renderFailureLogged.Add(failureKey)
                    DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "ControlsLayer.RenderControlTree.RenderInternal:" & ctrl.GetType().FullName & ":" & If(ctrl.Name, String.Empty), "RenderControlTree")
                End If
                Return
            Finally
                canvas.RestoreToCount(saveCount)
            End Try

            ' Children are drawn after the canvas is restored, so the parent's clip does not carry
            ' over; each child applies only its own clip.
            For Each nestedChild In ctrl.GetChildrenSnapshotInternal()
                RenderControlTree(canvas, ctx, nestedChild, viewportPx)
            Next

            ' A nested layer is drawn last, over this control and its children, with its own
            ' failures logged once per key and contained here.
            If ctrl.HasChildLayerInternal() Then
                Try
                    ctrl.ChildLayerInternal.Render(canvas, ctx)
                Catch ex As Exception
                    Dim failureKey = "ChildLayer|" & ctrl.GetType().FullName & "|" & If(ctrl.Name, String.Empty) & "|" & ex.GetType().FullName
                    If Not _renderFailureLogged.Contains(failureKey) Then
                        _renderFailureLogged.Add(failureKey)
                        DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "ControlsLayer.RenderControlTree.ChildLayer:" & ctrl.GetType().FullName & ":" & If(ctrl.Name, String.Empty), "RenderControlTree")
                    End If
                End Try
            End If
        End Sub

        Private Shared Function ResolveViewportPx(canvas As SKCanvas) As SKRect
            If canvas Is Nothing Then Return SKRect.Empty

            Try
                ' Uses the canvas's current clip in local coordinates; a degenerate result or an
                ' exception yields an empty rectangle, which turns culling off.
                Dim clipBounds = canvas.LocalClipBounds
                If clipBounds.Width <= 0.5F OrElse clipBounds.Height <= 0.5F Then Return SKRect.Empty
                Return clipBounds
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "ControlsLayer.ResolveViewportPx", "ResolveViewportPx")
                Return SKRect.Empty
            End Try
        End Function

        Private Shared Function RectsIntersect(rectA As SKRect, rectB As SKRect) As Boolean
            ' Edges that only touch do not count: a rectangle whose right edge is 10 does not meet
            ' one whose left edge is 10.
            If rectA.Right <= rectB.Left OrElse rectB.Right <= rectA.Left Then Return False
            If rectA.Bottom <= rectB.Top OrElse rectB.Bottom <= rectA.Top Then Return False
            Return True
        End Function

        ' ----------------------------
        ' State
        ' ----------------------------
        Private _hot As DRAVOLIOControlBase
        ''' <summary>
        ''' The captured control receives every move and release until the capture ends; the hot
        ''' field above it is the control last found under the pointer.
        ''' </summary>
        Private _captured As DRAVOLIOControlBase
        ''' <summary>
        ''' Target of keyboard and IME routing; it is kept only while CanStayFocused holds.
        ''' </summary>
        Private _focusedControl As DRAVOLIOControlBase
        ''' <summary>
        ''' Set only by the two-argument constructor and used as the parent for roots that have
        ''' none.
        ''' </summary>
        Private ReadOnly _ownerControl As DRAVOLIOControlBase
        Private _disposed As Boolean
        Private _host As ThemeHost
        Private _runtimeServices As DRAVOLIOControlRuntimeServices
        Private _invalidate As Action
        Private _focusForwarder As Action(Of DRAVOLIOControlBase)
        ''' <summary>
        ''' True only while the invalidate callback is running; it blocks reentrant calls.
        ''' </summary>
        Private _invalidatePending As Boolean
        ''' <summary>
        ''' Nesting depth of update blocks; requests made while it is above zero only set the
        ''' deferred flag.
        ''' </summary>
        Private _updateDepth As Integer
        Private _invalidateDeferred As Boolean
        Private _visualInvalidationVersion As Integer
        ''' <summary>
        ''' Shared by every layer and never cleared, so a failure key logged by one layer is not
        ''' logged again by any other for the life of the process.
        ''' </summary>
        Private Shared ReadOnly _renderFailureLogged As New HashSet(Of String)
    End Class

End Namespace
