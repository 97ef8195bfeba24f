' Keeps an ordered list of root control trees and routes painting, pointer, keyboard, text and IME
' input through them, tracking one hovered control (_hot), one pointer-captured control and one
' focused control. Pointer entry points turn client pixels into surface pixels by multiplying by a
' normalized DPI factor. They then hit-test the roots from last to first, checking a root's nested
' child layer before its children and the root itself. Every input entry point first calls
' ValidateTransientState, so hover, capture and focus drop controls that became hidden, disabled,
' unowned or unwilling. SetHost attaches or detaches every tree, and nested child layers receive
' the same host, invalidate callback and focus forwarder recursively.
Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Diagnostics

Namespace JalriRex.Controls

    ''' <summary>
    ''' Internal helper layer that owns an ORDERED collection of root controls.
    ''' </summary>
    ''' <remarks>
    ''' ControlsLayer is the ONLY module allowed to interpret high-level layer
    ''' semantics such as hit-testing, hover tracking, capture and layer-local
    ''' focus routing.
    '''
    ''' Owner layouts and owner controls MUST NOT implement duplicate routing or
    ''' traversal logic outside this layer.
    '''
    ''' Child layers follow the same contract.
    '''
    ''' Invariants:
    ''' - Enabled means ordinary mouse hit-testing allowed.
    ''' - WantsKeyboardFocus / WantsPointerFocus may override focus behavior.
    ''' - _hot cleared when disabled, hidden, detached, or no longer top hit.
    ''' - _captured ends on Disabled, Hidden, Detach, or layer clear.
    ''' - _focusedControl keeps the focus chain single-focus.
    ''' - When ControlsLayer belongs to ControlsBase, focus/activation may be
    '''   forwarded to the owner control so parent-owner state stays coherent.
    ''' - Keyboard/IME routing uses focused control + parent chain.
    ''' </remarks>
    Friend NotInheritable Class ControlsLayer
        Implements IDisposable

        ''' <summary>
        ''' Index order is paint order: index 0 is drawn first, and hit-testing walks backward, so
        ''' the last item is topmost. Add refuses duplicates, and BringToFront reorders by moving a
        ''' root to the end.
        ''' </summary>
        Private ReadOnly _items As New List(Of ControlsBase)()
        Private _disposed As Boolean

        ''' <summary>
        ''' Called only through RequestInvalidate. That same RequestInvalidate is handed down to
        ''' attached controls and nested child layers, so a redraw from any depth ends up here.
        ''' </summary>
        Private _invalidate As System.Action
        Private _host As ThemeHost

        ' Owner/root callback used so structural focus requests can be forwarded
        ' through the parent control instead of mutating layer focus directly.
        Private _focusForwarder As System.Action(Of ControlsBase)

        ' Layer-local interaction state
        Private _hot As ControlsBase
        ''' <summary>
        ''' Set only after a control's MouseDownInternal returns True. While it is set, mouse moves
        ''' go only to this control and hover tracking is frozen.
        ''' </summary>
        Private _captured As ControlsBase
        ''' <summary>
        ''' Only one control is stored, but SetFocusedControl marks its whole parent chain as
        ''' keyboard-focused.
        ''' </summary>
        Private _focusedControl As ControlsBase

        ''' <summary>
        ''' Set only for a child layer. Add adopts parentless roots under this control, and
        ''' GetOwningRoot stops climbing when it reaches it.
        ''' </summary>
        Private ReadOnly _ownerControl As ControlsBase
        ''' <summary>
        ''' Re-entrancy guard: a request raised while the invalidate callback is still running is
        ''' dropped rather than nested.
        ''' </summary>
        Private _invalidatePending As Boolean

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Without a callback, RequestInvalidate does nothing until SetInvalidate supplies one.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(invalidate As System.Action)
            _invalidate = invalidate
        End Sub

        ''' <summary>
        ''' Used for the child layer of a control. Roots added here get this owner as their parent,
        ''' so key and text routing climbs out of the layer into the owner's chain.
        ''' </summary>
        Friend Sub New(invalidate As System.Action, ownerControl As ControlsBase)
            _invalidate = invalidate
            _ownerControl = ownerControl
        End Sub

        ''' <summary>
        ''' Replacing the callback does not reach controls that are already attached; they keep the
        ''' RequestInvalidate delegate handed to them in AttachControlTree.
        ''' </summary>
        Public Sub SetInvalidate(invalidate As System.Action)
            If _disposed Then Return
            _invalidate = invalidate
        End Sub

        ''' <summary>
        ''' Walks every existing tree again so a changed forwarder reaches controls added earlier.
        ''' Passing Nothing makes them fall back to this layer's FocusControl.
        ''' </summary>
        Public Sub SetFocusForwarder(forwarder As System.Action(Of ControlsBase))
            If _disposed Then Return

            _focusForwarder = forwarder

            For Each item In _items
                If item Is Nothing Then Continue For
                InstallFocusRequestTree(item)
            Next
        End Sub

        ''' <summary>
        ''' Order matters here: transient state is cleared while the old host is still set, then
        ''' every tree is detached from the old host and attached to the new one. Passing the
        ''' current host again returns at once, without any detach or reattach churn.
        ''' </summary>
        Public Sub SetHost(host As ThemeHost)
            If _disposed Then Return
            If ReferenceEquals(_host, host) Then Return

            ' The context is taken before _host is replaced, so leave and cancel notifications
            ' receive the old host's context. If there is no host, they receive Nothing.
            Dim oldCtx = TryGetContext()

            ClearTransientState(oldCtx)

            If _host IsNot Nothing Then
                For Each item In _items
                    If item Is Nothing Then Continue For
                    DetachControlTree(item)
                Next
            End If

            _host = host

            If _host IsNot Nothing Then
                For Each item In _items
                    If item Is Nothing Then Continue For
                    AttachControlTree(item)
                Next
            End If

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' A null control throws, while a control that is already present is silently ignored.
        ''' Focus callbacks are installed even without a host, and attaching waits until SetHost
        ''' supplies one.
        ''' </summary>
        Public Sub Add(ctrl As ControlsBase)
            If _disposed Then Return
            If ctrl Is Nothing Then Throw New ArgumentNullException(NameOf(ctrl))
            If _items.Contains(ctrl) Then Return

            If _ownerControl IsNot Nothing Then
                ' For example, a control with no parent is adopted by the owner. A control already
                ' parented to a different control throws before the list or any state is touched.
                If ctrl.ParentControlInternal Is Nothing Then
                    ctrl.SetParentControlInternal(_ownerControl)
                ElseIf Not ReferenceEquals(ctrl.ParentControlInternal, _ownerControl) Then
                    Throw New InvalidOperationException("Child layer control already belongs to another parent.")
                End If
            End If

            _items.Add(ctrl)

            InstallFocusRequestTree(ctrl)

            If _host IsNot Nothing Then AttachControlTree(ctrl)

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Hover, capture and focus are released first, while the removed tree's parent links still
        ''' reach ctrl. If focus sits on a grandchild of ctrl, walking up from it finds ctrl and
        ''' focus is cleared.
        ''' </summary>
        Public Sub Remove(ctrl As ControlsBase)
            If _disposed Then Return
            If ctrl Is Nothing Then Return
            If Not _items.Contains(ctrl) Then Return

            Dim ctx = TryGetContext()
            If IsSelfOrDescendantOf(_captured, ctrl) Then CancelPointerCapture(ctx)
            If IsSelfOrDescendantOf(_hot, ctrl) Then SetHotControl(ctx, Nothing, False)
            If IsSelfOrDescendantOf(_focusedControl, ctrl) Then SetFocusedControl(Nothing)

            UninstallFocusRequestTree(ctrl)
            If _host IsNot Nothing Then DetachControlTree(ctrl)

            ' Only a parent link that this layer set is undone; a root that was added without an
            ' owner keeps whatever parent it had.
            If _ownerControl IsNot Nothing AndAlso ReferenceEquals(ctrl.ParentControlInternal, _ownerControl) Then
                ctrl.SetParentControlInternal(Nothing)
            End If

            _items.Remove(ctrl)

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Transient state for the whole layer is cleared before any tree loses its host or
        ''' callbacks, so cancel and leave notifications still reach attached controls.
        ''' </summary>
        Public Sub Clear()
            If _disposed Then Return

            Dim ctx = TryGetContext()
            ClearTransientState(ctx)

            For Each ctrl In _items
                If ctrl Is Nothing Then Continue For
                UninstallFocusRequestTree(ctrl)
                If _host IsNot Nothing Then DetachControlTree(ctrl)
            Next

            ' Parent links are reset in a second pass, only after every tree has been detached.
            If _ownerControl IsNot Nothing Then
                For Each ctrl In _items
                    If ctrl Is Nothing Then Continue For
                    If ReferenceEquals(ctrl.ParentControlInternal, _ownerControl) Then
                        ctrl.SetParentControlInternal(Nothing)
                    End If
                Next
            End If

            _items.Clear()

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Accepts any control inside one of the trees and moves that tree's root to the end. For
        ''' example, items [A, B, C] with a child of A passed in become [B, C, A]. A root that is
        ''' already last returns without requesting a redraw.
        ''' </summary>
        Public Sub BringToFront(ctrl As ControlsBase)
            If _disposed Then Return
            If ctrl Is Nothing Then Return

            Dim root = GetOwningRoot(ctrl)
            If root Is Nothing Then Return

            Dim idx = _items.IndexOf(root)
            If idx < 0 Then Return
            If idx = _items.Count - 1 Then Return

            _items.RemoveAt(idx)
            _items.Add(root)

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Returns a copy, so callers can iterate while the layer changes. After Dispose it returns
        ''' an empty array.
        ''' </summary>
        Public Function GetSnapshot() As ControlsBase()
            If _disposed Then Return Array.Empty(Of ControlsBase)()
            Return _items.ToArray()
        End Function

        ''' <summary>
        ''' Validation runs before painting so stale hover or capture is dropped first. The array
        ''' copy keeps the loop intact if a render callback adds or removes roots.
        ''' </summary>
        Friend Sub Render(canvas As SkiaSharp.SKCanvas, ctx As ThemeContext)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            ValidateTransientState(ctx)

            ' Render root trees
            Dim snapshot = _items.ToArray()

            For Each ctrl In snapshot
                RenderControlTree(canvas, ctx, ctrl)
            Next
        End Sub

        ''' <summary>
        ''' Client coordinates are converted once here. Nested child layers are reached through
        ''' hit-testing in surface coordinates, so they are not converted again.
        ''' </summary>
        Friend Sub MouseMove(ctx As ThemeContext, ptClientPx As SKPoint)
            If _disposed Then Return
            If ctx Is Nothing Then Return
            MouseMoveSurface(ctx, ToSurfacePx(ctx, ptClientPx))
        End Sub

        ''' <summary>
        ''' While capture is active, every move goes to the captured control, even outside its
        ''' bounds, and hover is left unchanged. If the captured control can no longer receive
        ''' pointer input, capture is cancelled and this move is dropped without a hover update.
        ''' </summary>
        Friend Sub MouseMoveSurface(ctx As ThemeContext, ptSurface As SKPoint)
            If _disposed OrElse ctx Is Nothing Then Return

            ValidateTransientState(ctx)

            If _captured IsNot Nothing Then
                If CanRoutePointerTo(_captured) Then
                    _captured.MouseMoveInternal(ctx, ptSurface)
                Else
                    CancelPointerCapture(ctx)
                End If
                Return
            End If

            ' A hover change sends a leave to the old control and requests a redraw. No separate
            ' enter call exists: the new hot control learns of hover from the MouseMoveInternal
            ' that follows.
            Dim hit = HitTestTopPointerEnabled(ctx, ptSurface)
            If Not ReferenceEquals(_hot, hit) Then
                SetHotControl(ctx, hit, True)
            End If

            If _hot IsNot Nothing Then
                _hot.MouseMoveInternal(ctx, ptSurface)
            End If
        End Sub

        ''' <summary>
        ''' Only hover is cleared. A pointer capture survives leaving the surface, and a redraw is
        ''' requested even when nothing was hot.
        ''' </summary>
        Friend Sub MouseLeave(ctx As ThemeContext)
            If _disposed OrElse ctx Is Nothing Then Return

            ValidateTransientState(ctx)

            If _hot IsNot Nothing Then
                SetHotControl(ctx, Nothing, False)
            End If

            RequestInvalidate()
        End Sub

        Friend Sub MouseDown(ctx As ThemeContext, ptClientPx As SKPoint, button As Integer)
            If _disposed OrElse ctx Is Nothing Then Return
            MouseDownSurface(ctx, ToSurfacePx(ctx, ptClientPx), button)
        End Sub

        ''' <summary>
        ''' Any earlier capture is cancelled first, so a second press while one is held sends a
        ''' cancel to the previously captured control.
        ''' </summary>
        Friend Sub MouseDownSurface(ctx As ThemeContext, ptSurface As SKPoint, button As Integer)
            If _disposed OrElse ctx Is Nothing Then Return

            ValidateTransientState(ctx)
            CancelPointerCapture(ctx)

            Dim hit = HitTestTopPointerEnabled(ctx, ptSurface)
            ' A press on empty space clears both focus and hover.
            If hit Is Nothing Then
                SetFocusedControl(Nothing)
                SetHotControl(ctx, Nothing, False)
                RequestInvalidate()
                Return
            End If

            ' Focus is decided before the control handles the press, so its MouseDownInternal
            ' already sees the new focus state.
            SetFocusedControlFromPointer(hit)

            If Not ReferenceEquals(_hot, hit) Then
                SetHotControl(ctx, hit, False)
            End If

            Dim consumed As Boolean = False
            ' A handler that throws is treated as not consuming the press, so no capture starts.
            Try
                consumed = hit.MouseDownInternal(ctx, ptSurface, button)
            Catch
                consumed = False
            End Try

            If consumed Then
                ' SetCapturedControl checks routability again, so a handler that hid or disabled
                ' its own control ends up with no capture.
                SetCapturedControl(hit)
                RequestInvalidate()
            Else
                SetCapturedControl(Nothing)
            End If
        End Sub

        Friend Sub MouseUp(ctx As ThemeContext, ptClientPx As SKPoint, button As Integer)
            If _disposed OrElse ctx Is Nothing Then Return
            MouseUpSurface(ctx, ToSurfacePx(ctx, ptClientPx), button)
        End Sub

        ''' <summary>
        ''' Capture is released before the captured control is notified, so anything the handler
        ''' triggers sees no capture. The release goes to the captured control even when the pointer
        ''' is outside it.
        ''' </summary>
        Friend Sub MouseUpSurface(ctx As ThemeContext, ptSurface As SKPoint, button As Integer)
            If _disposed OrElse ctx Is Nothing Then Return

            ValidateTransientState(ctx)

            Dim oldCaptured = _captured
            SetCapturedControl(Nothing)

            If oldCaptured IsNot Nothing Then
                If CanRoutePointerTo(oldCaptured) Then
                    oldCaptured.MouseUpInternal(ctx, ptSurface, button)
                End If

                ' Hover was frozen during capture, so it is recomputed at the release point.
                Dim releasedHit = HitTestTopPointerEnabled(ctx, ptSurface)
                If Not ReferenceEquals(_hot, releasedHit) Then
                    SetHotControl(ctx, releasedHit, False)
                End If

                RequestInvalidate()
                Return
            End If

            ' With no capture, the release goes to whatever control is under the pointer.
            Dim hit = HitTestTopPointerEnabled(ctx, ptSurface)
            If Not ReferenceEquals(_hot, hit) Then
                SetHotControl(ctx, hit, False)
            End If

            If _hot IsNot Nothing Then
                _hot.MouseUpInternal(ctx, ptSurface, button)
                RequestInvalidate()
            End If
        End Sub

        Friend Sub MouseWheel(ctx As ThemeContext, ptClientPx As SKPoint, delta As Integer)
            If _disposed OrElse ctx Is Nothing Then Return
            MouseWheelSurface(ctx, ToSurfacePx(ctx, ptClientPx), delta)
        End Sub

        ''' <summary>
        ''' Target priority is the captured control, then the hot control, then a fresh hit-test.
        ''' Each candidate must still be able to receive pointer input. Note that MouseWheelInternal
        ''' takes delta before the point.
        ''' </summary>
        Friend Sub MouseWheelSurface(ctx As ThemeContext, ptSurface As SKPoint, delta As Integer)
            If _disposed OrElse ctx Is Nothing Then Return

            ValidateTransientState(ctx)

            Dim target = _captured
            If target Is Nothing OrElse Not CanRoutePointerTo(target) Then target = _hot
            If target Is Nothing OrElse Not CanRoutePointerTo(target) Then target = HitTestTopPointerEnabled(ctx, ptSurface)

            If target IsNot Nothing Then
                target.MouseWheelInternal(ctx, delta, ptSurface)
                RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Bubbles from the focused control up its parent chain; with nothing focused, it returns
        ''' False. For a child layer, the chain climbs past its roots into the owner control and
        ''' that control's ancestors.
        ''' </summary>
        Friend Function KeyDown(ctx As ThemeContext, keyCode As System.Windows.Forms.Keys) As [Boolean]
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ValidateTransientState(ctx)

            Return RouteKeyDownChain(ctx, _focusedControl, keyCode)
        End Function

        Friend Function KeyUp(ctx As ThemeContext, keyCode As System.Windows.Forms.Keys) As [Boolean]
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ValidateTransientState(ctx)

            Return RouteKeyUpChain(ctx, _focusedControl, keyCode)
        End Function

        ''' <summary>
        ''' Null or empty text returns False without calling any control.
        ''' </summary>
        Friend Function TextInput(ctx As ThemeContext, text As String) As [Boolean]
            If _disposed Then Return False
            If ctx Is Nothing Then Return False
            If String.IsNullOrEmpty(text) Then Return False

            ValidateTransientState(ctx)

            Return RouteTextInputChain(ctx, _focusedControl, text)
        End Function

        ''' <summary>
        ''' Only controls in the chain that implement IMASTextInputControl see the message. Others
        ''' are skipped, and the climb continues to their parent.
        ''' </summary>
        Friend Function Win32ImeMessage(ctx As ThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As [Boolean]
            If _disposed Then Return False
            If ctx Is Nothing Then Return False

            ValidateTransientState(ctx)

            Return RouteWin32ImeMessageChain(ctx, _focusedControl, hwnd, message, wParam, lParam)
        End Function

        ''' <summary>
        ''' Capture is cancelled and hover cleared first. The focused control is then told about the
        ''' loss while it still holds focus, and only afterwards is focus cleared.
        ''' </summary>
        Friend Sub HostLostFocus(ctx As ThemeContext)
            If _disposed Then Return
            If ctx Is Nothing Then Return

            ValidateTransientState(ctx)

            CancelPointerCapture(ctx)
            If _hot IsNot Nothing Then SetHotControl(ctx, Nothing, False)

            If _focusedControl IsNot Nothing Then
                Try
                    _focusedControl.HostLostFocusInternal(ctx)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "HostLostFocus",
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Controls\Core\ControlsLayer.vb", 610)
                End Try
            End If

            SetFocusedControl(Nothing)

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Passing Nothing clears focus. A control from another layer is ignored, and
        ''' SetFocusedControl may still refuse a control that cannot stay focused. This method is
        ''' the default focus-request callback when no forwarder is set.
        ''' </summary>
        Public Sub FocusControl(ctrl As ControlsBase)
            If _disposed Then Return
            If ctrl IsNot Nothing AndAlso Not IsOwnedByThisLayer(ctrl) Then Return
            SetFocusedControl(ctrl)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Walks the full parent chain, including ancestors outside this layer, so hiding an owner
        ''' control hides its whole child layer.
        ''' </summary>
        Private Shared Function HasVisibleAncestorChain(c As ControlsBase) As Boolean

            Dim cur = c

            While cur IsNot Nothing
                If Not cur.Visible Then Return False
                cur = cur.ParentControlInternal
            End While

            Return True

        End Function
        Private Shared Function HasEnabledAncestorChain(c As ControlsBase) As Boolean

            Dim cur = c

            While cur IsNot Nothing
                If Not cur.Enabled Then Return False
                cur = cur.ParentControlInternal
            End While

            Return True

        End Function

        ''' <summary>
        ''' A control is interactive only if it and every ancestor are both visible and enabled.
        ''' </summary>
        Private Shared Function IsInteractive(c As ControlsBase) As Boolean

            If c Is Nothing Then Return False

            If Not HasVisibleAncestorChain(c) Then Return False
            If Not HasEnabledAncestorChain(c) Then Return False

            Return True

        End Function

        Private Shared Function IsRenderable(c As ControlsBase) As Boolean

            If c Is Nothing Then Return False

            ' Hidden controls must never render.
            If Not HasVisibleAncestorChain(c) Then Return False

            ' Disabled controls still render so owner UIs can present muted state.
            Return True

        End Function

        ''' <summary>
        ''' A control that returns True from ExcludeFromPointerRoutingInternal cannot be hit,
        ''' hovered or captured. Because the hit-test stops at such a control, its whole subtree is
        ''' skipped too.
        ''' </summary>
        Private Shared Function AcceptsPointerRouting(c As ControlsBase) As Boolean

            If c Is Nothing Then Return False

            ' Generic ControlsLayer must remain agnostic to scroll-overlay semantics.
            ' Owner-managed scroll policy is interpreted by higher-level control layers.
            Return Not c.ExcludeFromPointerRoutingInternal()

        End Function

        Private Function IsOwnedByThisLayer(c As ControlsBase) As Boolean
            If c Is Nothing Then Return False
            Return (GetOwningRoot(c) IsNot Nothing)
        End Function

        ''' <summary>
        ''' With an owner set, the climb stops at the control whose parent is the owner, or at a
        ''' parentless control. Without an owner, it climbs to the topmost ancestor. Either way, the
        ''' result counts only if it is one of _items. Example: owner O, root R with parent O, child
        ''' C with parent R; starting from C gives R.
        ''' </summary>
        Private Function GetOwningRoot(c As ControlsBase) As ControlsBase
            If c Is Nothing Then Return Nothing

            Dim cur = c
            If _ownerControl IsNot Nothing Then
                While cur.ParentControlInternal IsNot Nothing AndAlso
                      Not ReferenceEquals(cur.ParentControlInternal, _ownerControl)
                    cur = cur.ParentControlInternal
                End While

                If _items.Contains(cur) Then Return cur
                Return Nothing
            End If

            While cur.ParentControlInternal IsNot Nothing
                cur = cur.ParentControlInternal
            End While

            If _items.Contains(cur) Then
                Return cur
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Focus depends on WantsKeyboardFocusInternal, not on pointer routing, so a control that
        ''' is excluded from pointer routing can still hold keyboard focus.
        ''' </summary>
        Private Function CanStayFocused(c As ControlsBase) As Boolean

            If c Is Nothing Then Return False
            If Not IsOwnedByThisLayer(c) Then Return False
            If Not IsInteractive(c) Then Return False

            ' Focus stays bound to the explicit focus contract, not the pointer contract.
            If Not c.WantsKeyboardFocusInternal() Then Return False

            Return True

        End Function

        Private Function CanRoutePointerTo(c As ControlsBase) As Boolean
            If c Is Nothing Then Return False
            If Not IsOwnedByThisLayer(c) Then Return False
            If Not IsInteractive(c) Then Return False
            If Not AcceptsPointerRouting(c) Then Return False
            Return True
        End Function


        ''' <summary>
        ''' Chooses the topmost pointer-enabled Interactive control using ZOrder
        ''' semantics across all root trees.
        ''' </summary>
        Private Function HitTestTopPointerEnabled(ctx As ThemeContext, ptSurfacePx As SKPoint) As ControlsBase
            ' Walks roots from last to first, so the topmost tree that reports a hit wins.
            For i As Integer = _items.Count - 1 To 0 Step -1
                Dim root = _items(i)
                Dim hit = HitTestWithinSubtree(root, ctx, ptSurfacePx)
                If hit IsNot Nothing Then Return hit
            Next
            Return Nothing
        End Function

        Private Function HitTestWithinSubtree(root As ControlsBase, ctx As ThemeContext, ptSurfacePx As SKPoint) As ControlsBase
            If root Is Nothing Then Return Nothing
            ' Rejecting a root here skips its nested child layer and all its children as well.
            If Not CanRoutePointerTo(root) Then Return Nothing

            ' The nested child layer is checked before this control's own children, matching
            ' render order, where the child layer is painted last.
            If root.HasChildLayerInternal() Then
                Dim childHit = root.ChildLayerInternal.HitTestTopPointerEnabled(ctx, ptSurfacePx)
                If childHit IsNot Nothing Then Return childHit
            End If

            Dim children = root.GetChildrenSnapshotInternal()
            For i As Integer = children.Length - 1 To 0 Step -1
                Dim childHit = HitTestWithinSubtree(children(i), ctx, ptSurfacePx)
                If childHit IsNot Nothing Then Return childHit
            Next

            ' The control itself is tested last, so a child covering part of it wins within the
            ' overlap.
            If root.HitTestPx(ctx, ptSurfacePx) Then Return root

            Return Nothing
        End Function

        ''' <summary>
        ''' The new value is stored before the old control gets MouseLeaveInternal, so any
        ''' re-entrant read already sees the new hot control. A throwing leave handler is swallowed
        ''' and the change still stands.
        ''' </summary>
        Private Sub SetHotControl(ctx As ThemeContext, ctrl As ControlsBase, invalidate As [Boolean])
            If ReferenceEquals(_hot, ctrl) Then Return

            Dim oldHot = _hot
            _hot = ctrl

            If oldHot IsNot Nothing Then
                Try
                    oldHot.MouseLeaveInternal(ctx)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "SetHotControl",
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Controls\Core\ControlsLayer.vb", 773)
                End Try
            End If

            If invalidate Then
                RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Changes capture silently, with no notification. A target that cannot receive pointer
        ''' input becomes Nothing.
        ''' </summary>
        Private Sub SetCapturedControl(ctrl As ControlsBase)
            If ctrl IsNot Nothing AndAlso Not CanRoutePointerTo(ctrl) Then
                ctrl = Nothing
            End If

            If Not ReferenceEquals(_captured, ctrl) Then
                _captured = ctrl
            End If
        End Sub

        ''' <summary>
        ''' The field is cleared before MouseCancelInternal runs, so a re-entrant call during the
        ''' cancel finds nothing left to cancel.
        ''' </summary>
        Private Sub CancelPointerCapture(ctx As ThemeContext)
            Dim prev = _captured
            If prev Is Nothing Then Return

            _captured = Nothing

            Try
                prev.MouseCancelInternal(ctx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "CancelPointerCapture",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Controls\Core\ControlsLayer.vb", 801)
            End Try
        End Sub

        ''' <summary>
        ''' A pointer press gives focus only to a control that can stay focused and also wants
        ''' pointer focus. Otherwise focus is cleared rather than left on the previous control.
        ''' </summary>
        Private Sub SetFocusedControlFromPointer(ctrl As ControlsBase)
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

        ''' <summary>
        ''' Compares the old and new ancestor chains. Only controls that leave the chain get False;
        ''' then every member of the new chain gets True, from the outermost ancestor inward.
        ''' Example: old [T, P, W] and new [U, P, W] give False to T, then True to W, P and U.
        ''' </summary>
        Private Sub SetFocusedControl(ctrl As ControlsBase)
            If ctrl IsNot Nothing AndAlso Not CanStayFocused(ctrl) Then ctrl = Nothing
            If ReferenceEquals(_focusedControl, ctrl) Then Return

            Dim oldChain = BuildFocusChain(_focusedControl)
            Dim newChain = BuildFocusChain(ctrl)

            For Each oldItem In oldChain
                If Not newChain.Contains(oldItem) Then
                    oldItem.SetKeyboardFocusInternal(False)
                End If
            Next

            _focusedControl = ctrl

            For i As Integer = newChain.Count - 1 To 0 Step -1
                Dim newItem = newChain(i)
                If newItem IsNot Nothing Then
                    newItem.SetKeyboardFocusInternal(True)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The chain is ordered from the control outward and may include ancestors outside this
        ''' layer.
        ''' </summary>
        Private Shared Function BuildFocusChain(ctrl As ControlsBase) As List(Of ControlsBase)
            Dim chain As New List(Of ControlsBase)()
            Dim cur = ctrl
            While cur IsNot Nothing
                chain.Add(cur)
                cur = cur.ParentControlInternal
            End While
            Return chain
        End Function

        ''' <summary>
        ''' Releases capture first, then hover, then focus, so a captured control receives its
        ''' cancel before anything else changes.
        ''' </summary>
        Private Sub ClearTransientState(ctx As ThemeContext)
            CancelPointerCapture(ctx)
            SetHotControl(ctx, Nothing, False)
            SetFocusedControl(Nothing)
        End Sub

        ''' <summary>
        ''' Runs at the start of every input and render entry point, dropping hover, capture or
        ''' focus held by a control that lost visibility, enablement, ownership or willingness.
        ''' </summary>
        Private Sub ValidateTransientState(ctx As ThemeContext)
            If _hot IsNot Nothing AndAlso Not CanRoutePointerTo(_hot) Then
                SetHotControl(ctx, Nothing, False)
            End If

            If _captured IsNot Nothing AndAlso Not CanRoutePointerTo(_captured) Then
                CancelPointerCapture(ctx)
            End If

            If _focusedControl IsNot Nothing AndAlso Not CanStayFocused(_focusedControl) Then
                SetFocusedControl(Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the candidate is the ancestor itself, and False when either argument
        ''' is Nothing.
        ''' </summary>
        Private Shared Function IsSelfOrDescendantOf(candidate As ControlsBase, possibleAncestor As ControlsBase) As Boolean
            If candidate Is Nothing OrElse possibleAncestor Is Nothing Then Return False
            Dim cur = candidate
            While cur IsNot Nothing
                If ReferenceEquals(cur, possibleAncestor) Then Return True
                cur = cur.ParentControlInternal
            End While
            Return False
        End Function

        ''' <summary>
        ''' The first control that returns True stops the climb. Exceptions from key handlers are
        ''' not caught here, so they reach the caller of KeyDown.
        ''' </summary>
        Private Function RouteKeyDownChain(ctx As ThemeContext, startCtrl As ControlsBase, keyCode As System.Windows.Forms.Keys) As [Boolean]
            Dim cur = startCtrl

            While cur IsNot Nothing
                If cur.KeyDownInternal(ctx, keyCode) Then
                    Return True
                End If

                cur = cur.ParentControlInternal
            End While

            Return False
        End Function

        Private Function RouteKeyUpChain(ctx As ThemeContext, startCtrl As ControlsBase, keyCode As System.Windows.Forms.Keys) As [Boolean]
            Dim cur = startCtrl

            While cur IsNot Nothing
                If cur.KeyUpInternal(ctx, keyCode) Then
                    Return True
                End If

                cur = cur.ParentControlInternal
            End While

            Return False
        End Function

        Private Function RouteTextInputChain(ctx As ThemeContext, startCtrl As ControlsBase, text As String) As [Boolean]
            Dim cur = startCtrl

            While cur IsNot Nothing
                If cur.TextInputInternal(ctx, text) Then Return True
                cur = cur.ParentControlInternal
            End While

            Return False
        End Function

        Private Function RouteWin32ImeMessageChain(ctx As ThemeContext, startCtrl As ControlsBase, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As [Boolean]
            Dim cur = startCtrl
            Dim inputCtrl As IMASTextInputControl

            While cur IsNot Nothing
                inputCtrl = TryCast(cur, IMASTextInputControl)
                If inputCtrl IsNot Nothing AndAlso inputCtrl.ProcessWin32ImeMessage(hwnd, message, wParam, lParam) Then
                    Return True
                End If

                cur = cur.ParentControlInternal
            End While

            Return False
        End Function

        ''' <summary>
        ''' A control is attached before its children. If its Attach throws, the error is swallowed
        ''' and its children are still attached.
        ''' </summary>
        Private Sub AttachControlTree(ctrl As ControlsBase)
            If ctrl Is Nothing OrElse _host Is Nothing Then Return

            Try
                ctrl.Attach(_host, AddressOf RequestInvalidate)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "AttachControlTree",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Controls\Core\ControlsLayer.vb", 979)
            End Try

            Dim children = ctrl.GetChildrenSnapshotInternal()
            For Each child In children
                AttachControlTree(child)
            Next

            If ctrl.HasChildLayerInternal() Then
                ' The invalidate callback is set before SetHost, because SetHost ends with
                ' RequestInvalidate, which needs a callback to reach the top layer.
                ctrl.ChildLayerInternal.SetInvalidate(AddressOf RequestInvalidate)
                ctrl.ChildLayerInternal.SetHost(_host)

                ' With no forwarder, the nested layer's focus requests come to this layer's
                ' FocusControl. This layer accepts them because a nested root's parent chain leads
                ' back to one of this layer's roots.
                If _focusForwarder IsNot Nothing Then
                    ctrl.ChildLayerInternal.SetFocusForwarder(_focusForwarder)
                Else
                    ctrl.ChildLayerInternal.SetFocusForwarder(AddressOf FocusControl)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Tears down in the reverse order of AttachControlTree: nested child layer first, then
        ''' children, then the control itself.
        ''' </summary>
        Private Sub DetachControlTree(ctrl As ControlsBase)
            If ctrl Is Nothing Then Return

            If ctrl.HasChildLayerInternal() Then
                ctrl.ChildLayerInternal.SetHost(Nothing)
                ctrl.ChildLayerInternal.SetFocusForwarder(Nothing)
            End If

            Dim children = ctrl.GetChildrenSnapshotInternal()
            For Each child In children
                DetachControlTree(child)
            Next

            Try
                ctrl.Detach()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DetachControlTree",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Controls\Core\ControlsLayer.vb", 1013)
            End Try
        End Sub

        ''' <summary>
        ''' Every control in the tree, including controls inside nested child layers, sends focus
        ''' requests to the same target: the forwarder if one is set, otherwise this layer's
        ''' FocusControl.
        ''' </summary>
        Private Sub InstallFocusRequestTree(ctrl As ControlsBase)
            If ctrl Is Nothing Then Return

            If _focusForwarder IsNot Nothing Then
                ctrl.SetFocusRequestCallbackInternal(_focusForwarder)
            Else
                ctrl.SetFocusRequestCallbackInternal(AddressOf FocusControl)
            End If

            Dim children = ctrl.GetChildrenSnapshotInternal()
            For Each child In children
                InstallFocusRequestTree(child)
            Next

            If ctrl.HasChildLayerInternal() Then
                If _focusForwarder IsNot Nothing Then
                    ctrl.ChildLayerInternal.SetFocusForwarder(_focusForwarder)
                Else
                    ctrl.ChildLayerInternal.SetFocusForwarder(AddressOf FocusControl)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Clears the focus-request callback on every control in the tree. A nested child layer
        ''' gets a Nothing forwarder, so its controls fall back to that layer's own FocusControl.
        ''' </summary>
        Private Sub UninstallFocusRequestTree(ctrl As ControlsBase)
            If ctrl Is Nothing Then Return

            ctrl.SetFocusRequestCallbackInternal(Nothing)

            Dim children = ctrl.GetChildrenSnapshotInternal()
            For Each child In children
                UninstallFocusRequestTree(child)
            Next

            If ctrl.HasChildLayerInternal() Then
                ctrl.ChildLayerInternal.SetFocusForwarder(Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Only requests raised while the callback itself is running are dropped. Once the callback
        ''' returns, the next request invokes it again, and a callback that throws is swallowed.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _disposed Then Return
            If _invalidate Is Nothing Then Return
            If _invalidatePending Then Return

            _invalidatePending = True
            Try
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "RequestInvalidate",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Controls\Core\ControlsLayer.vb", 1067)
            Finally
                _invalidatePending = False
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing when there is no host or when the host throws. Callers pass that Nothing
        ''' on to leave and cancel notifications.
        ''' </summary>
        Private Function TryGetContext() As ThemeContext
            If _host Is Nothing Then Return Nothing
            Try
                Return _host.TryGetContext()
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' HOST DPI NORMALIZATION:
        ''' Converts Host-reported DPI into a Surface DPI.
        ''' Invalid values degrade to 1.0.
        ''' </summary>
        Private Shared Function NormalizeDpi(dpi As Single) As Single
            ' The value is used as a multiplier. For example, 1.254 becomes 1.25, while 0,
            ' negatives, NaN and infinities become 1.0, leaving coordinates unscaled.
            If dpi <= 0 OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                Return 1.0F
            End If

            Return CSng(Math.Round(dpi, 2))
        End Function


        ''' <summary>
        ''' Converts CLIENT px into SURFACE px for layer-level interaction.
        ''' </summary>
        ''' <remarks>
        ''' Layer hit-testing must use the same coordinate spaces as child control
        ''' rendering:
        '''   Client px → Surface px.
        ''' </remarks>

        Private Shared Function ToSurfacePx(ctx As ThemeContext, ptClientPx As SKPoint) As SKPoint

            ' Example: a factor of 1.5 turns client point (10, 20) into surface point (15, 30).
            Dim dpi As Single = NormalizeDpi(ctx.Dpi)

            Return New SKPoint(ptClientPx.X * dpi, ptClientPx.Y * dpi)

        End Function

        ''' <summary>
        ''' Disposes layer-local references.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Calling Dispose a second time does nothing. Afterwards, every public entry point
            ' returns early, because _disposed is set.
            If _disposed Then Return

            Dim ctx = TryGetContext()

            ClearTransientState(ctx)

            For Each ctrl In _items
                If ctrl Is Nothing Then Continue For
                UninstallFocusRequestTree(ctrl)
                If _host IsNot Nothing Then DetachControlTree(ctrl)
            Next

            _items.Clear()
            _invalidate = Nothing
            _host = Nothing
            _focusForwarder = Nothing

            _disposed = True

        End Sub

        ''' <summary>
        ''' A hidden control skips its whole subtree; a disabled control still paints. Example:
        ''' logical bounds (10, 10, 110, 40) at a factor of 1.5 become the surface rectangle (15,
        ''' 15, 165, 60).
        ''' </summary>
        Private Sub RenderControlTree(canvas As SkiaSharp.SKCanvas, ctx As ThemeContext, ctrl As ControlsBase)
            If ctrl Is Nothing Then Return
            If Not IsRenderable(ctrl) Then Return

            Dim dpi As Single = NormalizeDpi(ctx.Dpi)

            ' 1. Calculate this control's logical bounds.
            ' 2. Calculate Logical * dpi = Surface px.
            ' 3. Render this control.

            Dim logicalRect As SKRect = ctrl.BoundsLogical
            Dim surfaceRect As New SKRect(
                logicalRect.Left * dpi,
                logicalRect.Top * dpi,
                logicalRect.Right * dpi,
                logicalRect.Bottom * dpi)

            Dim saveCount As [Integer] = canvas.Save()

            Try

                ' The clip applies only to this control's own painting. The canvas is restored
                ' before its children render, so the clip does not carry over to them.
                Dim clipLogical As SKRect? = ctrl.ClipBoundsLogicalInternal
                If clipLogical.HasValue Then
                    Dim clipRect As SKRect = clipLogical.Value
                    Dim clipSurfaceRect As New SKRect(
                        clipRect.Left * dpi,
                        clipRect.Top * dpi,
                        clipRect.Right * dpi,
                        clipRect.Bottom * dpi)

                    ' A clip narrower or shorter than half a surface pixel returns from inside the
                    ' Try. The Finally still restores the canvas, but the children and child layer
                    ' of this control are not drawn.
                    If clipSurfaceRect.Width <= 0.5F OrElse clipSurfaceRect.Height <= 0.5F Then Return
                    canvas.ClipRect(clipSurfaceRect, SkiaSharp.SKClipOperation.Intersect, True)
                End If

                ctrl.RenderInternal(canvas, ctx, surfaceRect)

            Catch ex As Exception
                ' Failures are logged once for each combination of control type, name and
                ' exception type. After a failure, that control's children and child layer are
                ' skipped in this pass.
                Dim key As String = $"{ctrl.GetType().FullName}|{ctrl.Name}|{ex.GetType().FullName}"
                If Not _renderFailureLogged.Contains(key) Then
                    _renderFailureLogged.Add(key)
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "RenderControlTree",
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Controls\Core\ControlsLayer.vb", 1060)
                End If
                Return
            Finally
                canvas.RestoreToCount(saveCount)
            End Try

            Dim children = ctrl.GetChildrenSnapshotInternal()
            For Each child In children
                RenderControlTree(canvas, ctx, child)
            Next

            ' The child layer is painted after the children, so it appears on top, matching
            ' hit-testing, which checks it first.
            If ctrl.HasChildLayerInternal() Then
                Try
                    ctrl.ChildLayerInternal.Render(canvas, ctx)
                Catch ex As Exception
                    Dim key As String = $"ChildLayer|{ctrl.GetType().FullName}|{ctrl.Name}|{ex.GetType().FullName}"
                    If Not _renderFailureLogged.Contains(key) Then
                        _renderFailureLogged.Add(key)
                        DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "RenderControlTree",
                            "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Controls\Core\ControlsLayer.vb", 1083)
                    End If
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Shared by every layer and never cleared, so each failure key is logged at most once per
        ''' process.
        ''' </summary>
        Private Shared ReadOnly _renderFailureLogged As New HashSet(Of String)()

    End Class

End Namespace
