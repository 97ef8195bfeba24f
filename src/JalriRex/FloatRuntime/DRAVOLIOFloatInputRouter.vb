' Routes pointer, wheel, keyboard, text and IME input from the host to the topmost open float
' whose descriptor capabilities and content input policy both allow that kind of input. It also
' turns Escape presses and presses outside every float into close requests on the coordinator.
' Each route picks its target and content while holding _state.SyncRoot, then releases the lock
' before calling the content or the coordinator; content exceptions are passed to
' DRAVOLIOExceptionSilencer.Swallow and replaced by a fixed return value. A pointer down that hits
' a float records it in _capturedPointerHandle, so later moves and the matching up reach that
' float even away from its bounds. Stacking is decided by handle layer first, then by position in
' the host's record list.
Imports SkiaSharp
Imports JalriRex.Diagnostics
Imports JalriRex.Theming

Namespace JalriRex.FloatRuntime
''' <summary>
''' The Route functions return False when no float qualifies for the input. When a float qualifies,
''' they usually return the content's own result, and True if the content has no routed-input
''' handler. Pointer move, key routes and IME differ in the details noted at each one.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatInputRouter
    ''' <summary>
    ''' Used only to request closes, for Escape and outside-pointer dismissal.
    ''' </summary>
    Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator
    ''' <summary>
    ''' Supplies SyncRoot, which every public entry point locks, and the per-slot current records
    ''' used for handle lookups.
    ''' </summary>
    Private ReadOnly _state As DRAVOLIOFloatRuntimeState
    ''' <summary>
    ''' Supplies the ordered Records list and pixel bounds used for hit testing and stacking order.
    ''' </summary>
    Private ReadOnly _host As DRAVOLIOFloatHost
    ''' <summary>
    ''' Its CurrentFocusOwner is preferred over stacking order when keyboard and text targets are
    ''' chosen.
    ''' </summary>
    Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager

    ''' <summary>
    ''' Set by a pointer down that hits a float and cleared by pointer up, host focus loss, a
    ''' successful outside close of the same float, or the float no longer being current; the
    ''' routing paths read and write it under _state.SyncRoot.
    ''' </summary>
    Private _capturedPointerHandle As DRAVOLIOFloatHandle

    Public Sub New(coordinator As DRAVOLIOFloatCoordinator,
                   state As DRAVOLIOFloatRuntimeState,
                   host As DRAVOLIOFloatHost,
                   focusManager As DRAVOLIOFloatFocusManager)

        ' All four dependencies are required, and a null one throws before any field is assigned.
        If coordinator Is Nothing Then
            Throw New ArgumentNullException(NameOf(coordinator))
        End If

        If state Is Nothing Then
            Throw New ArgumentNullException(NameOf(state))
        End If

        If host Is Nothing Then
            Throw New ArgumentNullException(NameOf(host))
        End If

        If focusManager Is Nothing Then
            Throw New ArgumentNullException(NameOf(focusManager))
        End If

        _coordinator = coordinator
        _state = state
        _host = host
        _focusManager = focusManager
    End Sub

    ' ============================================================
    ' Pointer move
    ' ============================================================

    Public Function RoutePointerMove(ctx As ThemeContext, ptPx As SKPoint) As Boolean
        ' A null theme context means nothing is routed and the move is reported as not handled.
        If ctx Is Nothing Then Return False

        Dim target As DRAVOLIOFloatLifecycleRecord = Nothing
        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            ' The captured float is tried before hit testing, so a drag that leaves the float's
            ' bounds keeps reaching the float that got the down.
            target = FindCapturedPointerRecord()
            If target Is Nothing Then target = FindTopPointerRecordAt(ctx, ptPx)

            If target Is Nothing Then Return False

            Dim input = GetInputPolicy(target)
            If input Is Nothing Then Return False

            ' The descriptor capability and the content policy must both allow pointer input;
            ' either one alone is not enough.
            If Not HasCapability(target, DRAVOLIOFloatCapabilities.PointerInput) Then Return False
            If Not input.AcceptsPointerInput Then Return False

            ' Only the reference is taken under the lock; the handler itself is invoked after the
            ' lock is released.
            content = GetRoutedInputContent(target)
        End SyncLock

        ' A qualifying float without a routed-input handler still reports the move as taken.
        If content Is Nothing Then Return True

        Try
            ' The handler's outcome is not used: once a target is found, the move returns True
            ' even if the handler throws.
            content.PointerMoveFloat(ctx, ptPx)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                         NameOf(RoutePointerMove),
                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                         160)
        End Try

        Return True
    End Function

    ' ============================================================
    ' Pointer down
    ' ============================================================

    Public Function RoutePointerDown(ctx As ThemeContext,
                                     ptPx As SKPoint,
                                     button As MouseButtons) As Boolean
        If ctx Is Nothing Then Return False

        Dim work As OutsidePointerWork = Nothing
        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            ' A press never uses capture; it hit-tests fresh, and a hit replaces any earlier
            ' capture.
            Dim target = FindTopPointerRecordAt(ctx, ptPx)

            If target Is Nothing Then
                ' Nothing is under the point, so the topmost pointer-accepting float receives the
                ' outside-press treatment. For example, an open popup whose policy has
                ' CloseOnOutsidePointer and whose descriptor has OutsideDismiss is closed with
                ' reason OutsidePointer.
                work = PrepareOutsidePointerToTopRecord()
            Else
                Dim input = GetInputPolicy(target)
                ' These checks repeat the filters that FindTopPointerRecordAt applied to the same
                ' record inside this lock.
                If input Is Nothing Then Return False

                If Not HasCapability(target, DRAVOLIOFloatCapabilities.PointerInput) Then
                    Return False
                End If

                If Not input.AcceptsPointerInput Then
                    Return False
                End If

                ' Capture is set before the handler runs and stays set even if the content is
                ' missing, returns False or throws.
                CapturePointer(target.Handle)
                content = GetRoutedInputContent(target)
            End If
        End SyncLock

        If work IsNot Nothing Then
            ' The outside work runs after the lock is released, so the coordinator's Close is
            ' called unlocked.
            Return ExecuteOutsidePointerWork(work)
        End If

        If content Is Nothing Then Return True

        Try
            Return content.PointerDownFloat(ctx, ptPx, button)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                         NameOf(RoutePointerDown),
                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                         206)
            ' A throwing press handler still reports the press as handled, and the capture set
            ' above remains.
            Return True
        End Try
    End Function

    ' ============================================================
    ' Pointer up
    ' ============================================================

    Public Function RoutePointerUp(ctx As ThemeContext,
                                   ptPx As SKPoint,
                                   button As MouseButtons) As Boolean
        If ctx Is Nothing Then Return False

        Dim content As IMASFloatRoutedInputContent = Nothing
        Dim capturedFromState As Boolean = False

        SyncLock _state.SyncRoot
            Dim target = FindCapturedPointerRecord()
            ' Only an up that reached a captured float releases capture in the Finally block
            ' below.
            capturedFromState = target IsNot Nothing

            If target Is Nothing Then
                target = FindTopPointerRecordAt(ctx, ptPx)
            End If

            If target Is Nothing Then
                ' Each early False exit clears capture, whether or not the target came from
                ' capture, so a stale capture cannot outlive a failed up.
                ReleasePointerCapture()
                Return False
            End If

            Dim input = GetInputPolicy(target)
            If input Is Nothing Then
                ReleasePointerCapture()
                Return False
            End If

            If Not HasCapability(target, DRAVOLIOFloatCapabilities.PointerInput) Then
                ReleasePointerCapture()
                Return False
            End If

            If Not input.AcceptsPointerInput Then
                ReleasePointerCapture()
                Return False
            End If

            content = GetRoutedInputContent(target)

            If content Is Nothing Then
                ' Without content, capture is cleared here because the Finally block below is
                ' never reached on this path.
                If capturedFromState Then
                    ReleasePointerCapture()
                End If

                Return True
            End If
        End SyncLock

        Try
            content.PointerUpFloat(ctx, ptPx, button)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                         NameOf(RoutePointerUp),
                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                         254)
        Finally
            ' The lock is taken again because the handler ran unlocked. Example: a down on float A
            ' at (10,10) and a drag to (500,500) outside A end with A getting PointerUpFloat at
            ' (500,500), after which capture is cleared even if the handler threw.
            If capturedFromState Then
                SyncLock _state.SyncRoot
                    ReleasePointerCapture()
                End SyncLock
            End If
        End Try

        Return True
    End Function

    ' ============================================================
    ' Pointer wheel
    ' ============================================================

    Public Function RoutePointerWheel(ctx As ThemeContext,
                                      ptPx As SKPoint,
                                      delta As Integer) As Boolean
        If ctx Is Nothing Then Return False

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            ' Wheel input ignores capture and goes to the float under the cursor.
            Dim target = FindTopPointerRecordAt(ctx, ptPx)
            If target Is Nothing Then Return False

            Dim input = GetInputPolicy(target)
            If input Is Nothing Then Return False

            If Not HasCapability(target, DRAVOLIOFloatCapabilities.PointerInput) Then
                Return False
            End If

            If Not input.AcceptsPointerInput Then
                Return False
            End If

            content = GetRoutedInputContent(target)
        End SyncLock

        If content Is Nothing Then Return True

        Try
            Return content.PointerWheelFloat(ctx, ptPx, delta)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                         NameOf(RoutePointerWheel),
                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                         295)
            ' A throwing wheel handler still reports the wheel as handled.
            Return True
        End Try
    End Function

    ' ============================================================
    ' Keyboard
    ' ============================================================

    Public Function RouteKeyDown(ctx As ThemeContext,
                                 keyCode As Keys) As Boolean
        If ctx Is Nothing Then Return False

        ' Escape is first offered as a close of the keyboard target. If that close succeeds, the
        ' key is consumed and never reaches the content. If no float is eligible or Close returns
        ' False, Escape falls through to normal key routing below.
        If keyCode = Keys.Escape Then
            Dim escapedHandle As DRAVOLIOFloatHandle = Nothing

            ' Only the handle lookup is locked; Close is called after the lock is released.
            SyncLock _state.SyncRoot
                escapedHandle = FindEscapeCloseHandle()
            End SyncLock

            If escapedHandle IsNot Nothing AndAlso
               _coordinator.Close(escapedHandle,
                                  DRAVOLIOFloatCloseReason.EscapeKey,
                                  animated:=False) Then
                Return True
            End If
        End If

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim target = FindTopKeyboardRecord()
            If target Is Nothing Then Return False

            Dim input = GetInputPolicy(target)
            If input Is Nothing Then Return False

            If Not HasCapability(target, DRAVOLIOFloatCapabilities.KeyboardInput) Then
                Return False
            End If

            If Not input.AcceptsKeyboardInput Then
                Return False
            End If

            content = GetRoutedInputContent(target)
        End SyncLock

        If content Is Nothing Then Return True

        Try
            Return content.KeyDownFloat(ctx, keyCode)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                         NameOf(RouteKeyDown),
                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                         343)
            ' Unlike the pointer routes, a throwing key handler makes the key report as not
            ' handled.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Key up has no Escape handling, so the release of Escape always reaches the content under the
    ''' normal keyboard rules.
    ''' </summary>
    Public Function RouteKeyUp(ctx As ThemeContext,
                               keyCode As Keys) As Boolean
        If ctx Is Nothing Then Return False

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim target = FindTopKeyboardRecord()
            If target Is Nothing Then Return False

            Dim input = GetInputPolicy(target)
            If input Is Nothing Then Return False

            If Not HasCapability(target, DRAVOLIOFloatCapabilities.KeyboardInput) Then
                Return False
            End If

            If Not input.AcceptsKeyboardInput Then
                Return False
            End If

            content = GetRoutedInputContent(target)
        End SyncLock

        If content Is Nothing Then Return True

        Try
            Return content.KeyUpFloat(ctx, keyCode)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                         NameOf(RouteKeyUp),
                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                         373)
            ' A throwing handler reports the key up as not handled.
            Return False
        End Try
    End Function

    ' ============================================================
    ' Text
    ' ============================================================

    Public Function RouteTextInput(ctx As ThemeContext,
                                   text As String) As Boolean
        If ctx Is Nothing Then Return False
        ' Null or empty text is rejected before any lock or lookup.
        If String.IsNullOrEmpty(text) Then Return False

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            ' The text target prefers the focus owner, then the topmost text-accepting float, as
            ' chosen by FindTopTextRecord.
            Dim target = FindTopTextRecord()
            If target Is Nothing Then Return False

            Dim input = GetInputPolicy(target)
            If input Is Nothing Then Return False

            If Not HasCapability(target, DRAVOLIOFloatCapabilities.TextInput) Then
                Return False
            End If

            If Not input.AcceptsTextInput Then
                Return False
            End If

            content = GetRoutedInputContent(target)
        End SyncLock

        ' A qualifying float without a routed-input handler still reports the text as taken.
        If content Is Nothing Then Return True

        Try
            Return content.TextInputFloat(ctx, text)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                         NameOf(RouteTextInput),
                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                         404)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same target selection and checks as text input, and passes the raw window message
    ''' parameters through unchanged.
    ''' </summary>
    Public Function RouteWin32ImeMessage(ctx As ThemeContext,
                                         hwnd As IntPtr,
                                         message As Integer,
                                         wParam As IntPtr,
                                         lParam As IntPtr) As Boolean
        If ctx Is Nothing Then Return False

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim target = FindTopTextRecord()
            If target Is Nothing Then Return False

            Dim input = GetInputPolicy(target)
            If input Is Nothing Then Return False

            If Not HasCapability(target, DRAVOLIOFloatCapabilities.TextInput) Then
                Return False
            End If

            If Not input.AcceptsTextInput Then
                Return False
            End If

            content = GetRoutedInputContent(target)
        End SyncLock

        ' Unlike the other routes, a qualifying float without a routed-input handler reports the
        ' message as not handled.
        If content Is Nothing Then Return False

        Try
            Return content.Win32ImeMessageFloat(ctx,
                                                hwnd,
                                                message,
                                                wParam,
                                                lParam)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                         NameOf(RouteWin32ImeMessage),
                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                         437)
            Return False
        End Try
    End Function

    ' ============================================================
    ' Host focus
    ' ============================================================

    Public Sub HostLostFocus()
        ' Capture and focus are cleared under one lock, so a later pointer up is hit-tested
        ' instead of going to the previously captured float.
        SyncLock _state.SyncRoot
            ReleasePointerCapture()
            _focusManager.Clear()
        End SyncLock
    End Sub

    ' ============================================================
    ' Coordinator 调用的低层路由接口
    ' ============================================================

    Public Function RouteEscapeKey() As Boolean
        ' Applies the same eligibility as the Escape branch of RouteKeyDown but never falls back
        ' to key routing; it returns False when nothing is eligible or Close refuses.
        Dim handle As DRAVOLIOFloatHandle = Nothing

        SyncLock _state.SyncRoot
            handle = FindEscapeCloseHandle()
        End SyncLock

        If handle Is Nothing Then Return False

        Return _coordinator.Close(handle,
                                  DRAVOLIOFloatCloseReason.EscapeKey,
                                  animated:=False)
    End Function

    ''' <summary>
    ''' Uses the slot's current record in whatever lifecycle state it is in, with no hit test or
    ''' stacking check.
    ''' </summary>
    Public Function RouteOutsidePointerForSlot(slot As DRAVOLIOFloatSlot) As Boolean
        Dim work As OutsidePointerWork = Nothing

        SyncLock _state.SyncRoot
            Dim slotState = _state.GetSlotState(slot)
            ' An unknown slot or an empty slot yields False without consulting any policy.
            If slotState Is Nothing OrElse slotState.Current Is Nothing Then Return False

            work = PrepareOutsidePointerToRecord(slotState.Current)
        End SyncLock

        Return ExecuteOutsidePointerWork(work)
    End Function

    Public Function RouteOutsidePointerToHandle(handle As DRAVOLIOFloatHandle) As Boolean
        If handle Is Nothing Then Return False

        Dim work As OutsidePointerWork = Nothing

        SyncLock _state.SyncRoot
            ' The first slot whose current record matches both Id and Generation is used; with no
            ' match, work stays Nothing and the result is False.
            For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                If slotState Is Nothing OrElse slotState.Current Is Nothing Then Continue For

                If IsSameHandle(slotState.Current.Handle, handle) Then
                    work = PrepareOutsidePointerToRecord(slotState.Current)
                    Exit For
                End If
            Next
        End SyncLock

        Return ExecuteOutsidePointerWork(work)
    End Function

    ''' <summary>
    ''' Only Open current records count, so a float that is still Opening does not make this True,
    ''' though it does for HasAnyFloatVisual.
    ''' </summary>
    Public Function HasInteractiveFloat() As Boolean
        SyncLock _state.SyncRoot
            For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                If slotState Is Nothing Then Continue For
                If slotState.Current Is Nothing Then Continue For

                Dim record = slotState.Current

                If record.State <> DRAVOLIOFloatLifecycleState.Open Then
                    Continue For
                End If

                Dim input = GetInputPolicy(record)
                If input Is Nothing Then Continue For

                ' Each input kind needs both the capability flag and the matching policy switch;
                ' one matching kind is enough.
                If HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) AndAlso
                   input.AcceptsPointerInput Then
                    Return True
                End If

                If HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) AndAlso
                   input.AcceptsKeyboardInput Then
                    Return True
                End If

                If HasCapability(record, DRAVOLIOFloatCapabilities.TextInput) AndAlso
                   input.AcceptsTextInput Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ' ============================================================
    ' Hit target / close target
    ' ============================================================

    Private Function FindEscapeCloseHandle() As DRAVOLIOFloatHandle
        Dim target = FindTopKeyboardRecord()
        If target Is Nothing Then Return Nothing

        Dim input = GetInputPolicy(target)
        If input Is Nothing Then Return Nothing

        If Not HasCapability(target, DRAVOLIOFloatCapabilities.KeyboardInput) Then
            Return Nothing
        End If

        If Not input.AcceptsKeyboardInput Then
            Return Nothing
        End If

        If Not HasCapability(target, DRAVOLIOFloatCapabilities.EscapeDismiss) Then
            Return Nothing
        End If

        If Not input.CloseOnEscape Then
            Return Nothing
        End If

        Return target.Handle
    End Function

    Private Function PrepareOutsidePointerToTopRecord() As OutsidePointerWork
        ' The cursor position plays no part here; the topmost pointer-accepting float is chosen
        ' because the press missed every float.
        Dim target = FindTopPointerRecord()
        If target Is Nothing Then Return Nothing

        Return PrepareOutsidePointerToRecord(target)
    End Function

    Private Function PrepareOutsidePointerToRecord(record As DRAVOLIOFloatLifecycleRecord) As OutsidePointerWork
        If record Is Nothing Then Return Nothing

        Dim input = GetInputPolicy(record)
        If input Is Nothing Then Return Nothing

        ' Closing needs both the policy's CloseOnOutsidePointer and the descriptor's
        ' OutsideDismiss, while Swallow comes from the policy alone.
        Dim shouldClose = input.CloseOnOutsidePointer AndAlso
                          HasCapability(record, DRAVOLIOFloatCapabilities.OutsideDismiss)

        ' The values are copied out under the lock so that ExecuteOutsidePointerWork can act
        ' without reading the record again.
        Return New OutsidePointerWork With {
            .Handle = record.Handle,
            .ShouldClose = shouldClose,
            .Swallow = input.SwallowOutsidePointer
        }
    End Function

    Private Function ExecuteOutsidePointerWork(work As OutsidePointerWork) As Boolean
        If work Is Nothing Then Return False

        ' If the float does not close, the policy alone decides whether the outside press is
        ' reported as handled.
        If Not work.ShouldClose Then
            Return work.Swallow
        End If

        Dim closeStarted = _coordinator.Close(work.Handle,
                                              DRAVOLIOFloatCloseReason.OutsidePointer,
                                              animated:=False)

        ' A started close releases capture only if the closing float holds it, and reports the
        ' press as handled even when Swallow is False. Example: ShouldClose True, Swallow False
        ' and Close True give True; the same with Close False give False.
        If closeStarted Then
            ReleasePointerCaptureIfSame(work.Handle)
            Return True
        End If

        Return work.Swallow
    End Function

    ' ============================================================
    ' Record discovery
    ' ============================================================

    Private Function FindTopPointerRecordAt(ctx As ThemeContext,
                                            ptPx As SKPoint) As DRAVOLIOFloatLifecycleRecord
        Dim target As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing Then Continue For
            If record.Handle Is Nothing Then Continue For
            If record.State <> DRAVOLIOFloatLifecycleState.Open Then Continue For

            Dim input = GetInputPolicy(record)
            If input Is Nothing Then Continue For

            If Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) Then
                Continue For
            End If

            If Not input.AcceptsPointerInput Then
                Continue For
            End If

            Dim rectPx As SKRect = SKRect.Empty

            ' A record without pixel bounds cannot be hit.
            If Not _host.State.TryGetBoundsPx(record.Handle, rectPx) Then
                Continue For
            End If

            If Not rectPx.Contains(ptPx.X, ptPx.Y) Then
                Continue For
            End If

            Dim content = GetRoutedInputContent(record)
            ' Content without the routed interface counts as hit anywhere inside its bounds;
            ' content with the interface can reject points through HitTestFloat.
            If content IsNot Nothing Then
                Dim hitTestPassed As Boolean = False

                Try
                    ' Unlike the Route callbacks, HitTestFloat runs while _state.SyncRoot is held.
                    hitTestPassed = content.HitTestFloat(ctx, rectPx, ptPx)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                                 NameOf(FindTopPointerRecordAt),
                                                 "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\FloatRuntime\FocusManager\DRAVOLIOFloatInputRouter.vb",
                                                 694)
                    ' A throwing hit test counts as a miss, so the search moves on to lower
                    ' floats.
                    hitTestPassed = False
                End Try

                If Not hitTestPassed Then
                    Continue For
                End If
            End If

            ' Records arrive in host order, so among hits on the same layer a later record
            ' replaces an earlier one.
            If IsAboveForRouting(record, target) Then
                target = record
            End If
        Next

        Return target
    End Function

    ''' <summary>
    ''' Applies the same filters as FindTopPointerRecordAt but ignores bounds and hit testing.
    ''' </summary>
    Private Function FindTopPointerRecord() As DRAVOLIOFloatLifecycleRecord
        Dim target As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing Then Continue For
            If record.Handle Is Nothing Then Continue For
            If record.State <> DRAVOLIOFloatLifecycleState.Open Then Continue For

            Dim input = GetInputPolicy(record)
            If input Is Nothing Then Continue For

            If Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) Then
                Continue For
            End If

            If Not input.AcceptsPointerInput Then
                Continue For
            End If

            If IsAboveForRouting(record, target) Then
                target = record
            End If
        Next

        Return target
    End Function

    Private Function FindTopKeyboardRecord() As DRAVOLIOFloatLifecycleRecord
        ' The focus owner wins if it is still a current Open or Opening record that accepts
        ' keyboard input and the focus manager agrees. Otherwise the topmost Open
        ' keyboard-accepting float is chosen, which can be a different float from the focus owner.
        Dim focused = _focusManager.CurrentFocusOwner
        If focused IsNot Nothing Then
            Dim focusedRecord = FindCurrentRecordByHandle(focused)

            If focusedRecord IsNot Nothing Then
                Dim focusedInput = GetInputPolicy(focusedRecord)

                If focusedInput IsNot Nothing AndAlso
                   HasCapability(focusedRecord, DRAVOLIOFloatCapabilities.KeyboardInput) AndAlso
                   focusedInput.AcceptsKeyboardInput AndAlso
                   _focusManager.ShouldRouteKeyboardTo(focusedRecord) Then

                    Return focusedRecord
                End If
            End If
        End If

        Dim target As DRAVOLIOFloatLifecycleRecord = Nothing

        ' This fallback accepts only Open records, whereas the focused path above also accepts
        ' Opening ones.
        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing Then Continue For
            If record.Handle Is Nothing Then Continue For
            If record.State <> DRAVOLIOFloatLifecycleState.Open Then Continue For

            Dim input = GetInputPolicy(record)
            If input Is Nothing Then Continue For

            If Not HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) Then
                Continue For
            End If

            If Not input.AcceptsKeyboardInput Then
                Continue For
            End If

            If IsAboveForRouting(record, target) Then
                target = record
            End If
        Next

        Return target
    End Function

    Private Function FindTopTextRecord() As DRAVOLIOFloatLifecycleRecord
        ' Mirrors FindTopKeyboardRecord with TextInput checks, but still asks
        ' ShouldRouteKeyboardTo to approve the focus owner.
        Dim focused = _focusManager.CurrentFocusOwner
        If focused IsNot Nothing Then
            Dim focusedRecord = FindCurrentRecordByHandle(focused)

            If focusedRecord IsNot Nothing Then
                Dim focusedInput = GetInputPolicy(focusedRecord)

                If focusedInput IsNot Nothing AndAlso
                   HasCapability(focusedRecord, DRAVOLIOFloatCapabilities.TextInput) AndAlso
                   focusedInput.AcceptsTextInput AndAlso
                   _focusManager.ShouldRouteKeyboardTo(focusedRecord) Then

                    Return focusedRecord
                End If
            End If
        End If

        Dim target As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing Then Continue For
            If record.Handle Is Nothing Then Continue For
            If record.State <> DRAVOLIOFloatLifecycleState.Open Then Continue For

            Dim input = GetInputPolicy(record)
            If input Is Nothing Then Continue For

            If Not HasCapability(record, DRAVOLIOFloatCapabilities.TextInput) Then
                Continue For
            End If

            If Not input.AcceptsTextInput Then
                Continue For
            End If

            If IsAboveForRouting(record, target) Then
                target = record
            End If
        Next

        Return target
    End Function

    Private Function FindCapturedPointerRecord() As DRAVOLIOFloatLifecycleRecord
        ' Besides the lookup, this drops capture when the captured float is no longer a current
        ' Open or Opening record, for example after it closed or its slot moved to a newer
        ' generation.
        If _capturedPointerHandle Is Nothing Then Return Nothing

        Dim record = FindCurrentRecordByHandle(_capturedPointerHandle)

        If record Is Nothing Then
            ReleasePointerCapture()
            Return Nothing
        End If

        Return record
    End Function

    ''' <summary>
    ''' Searches slot currents rather than host records, matching by Id and Generation, so a stale
    ''' generation of a reused Id is not found.
    ''' </summary>
    Private Function FindCurrentRecordByHandle(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLifecycleRecord
        If handle Is Nothing Then Return Nothing

        For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
            If slotState Is Nothing Then Continue For
            If slotState.Current Is Nothing Then Continue For

            Dim current = slotState.Current

            If current.State <> DRAVOLIOFloatLifecycleState.Open AndAlso
               current.State <> DRAVOLIOFloatLifecycleState.Opening Then
                Continue For
            End If

            If IsSameHandle(current.Handle, handle) Then
                Return current
            End If
        Next

        Return Nothing
    End Function

    ' ============================================================
    ' Pointer capture
    ' ============================================================

    Private Sub CapturePointer(handle As DRAVOLIOFloatHandle)
        ' Passing Nothing clears capture instead of keeping the previous handle.
        If handle Is Nothing Then
            _capturedPointerHandle = Nothing
            Return
        End If

        _capturedPointerHandle = handle
    End Sub

    Private Sub ReleasePointerCapture()
        _capturedPointerHandle = Nothing
    End Sub

    Private Sub ReleasePointerCaptureIfSame(handle As DRAVOLIOFloatHandle)
        ' Capture is cleared only when it points at the given float, so closing float B leaves a
        ' capture held by float A intact.
        If _capturedPointerHandle Is Nothing OrElse handle Is Nothing Then
            Return
        End If

        If IsSameHandle(_capturedPointerHandle, handle) Then
            _capturedPointerHandle = Nothing
        End If
    End Sub

    ' ============================================================
    ' Record accessors
    ' ============================================================

    Private Shared Function GetInputPolicy(record As DRAVOLIOFloatLifecycleRecord) As IMASFloatInputPolicy
        If record Is Nothing Then Return Nothing
        If record.ResolvedRequest Is Nothing Then Return Nothing
        If record.ResolvedRequest.Request Is Nothing Then Return Nothing

        Return TryCast(record.ResolvedRequest.Request.Content, IMASFloatInputPolicy)
    End Function

    Private Shared Function GetRoutedInputContent(record As DRAVOLIOFloatLifecycleRecord) _
    As IMASFloatRoutedInputContent
        If record Is Nothing Then Return Nothing
        If record.ResolvedRequest Is Nothing Then Return Nothing
        If record.ResolvedRequest.Request Is Nothing Then Return Nothing

        Return TryCast(record.ResolvedRequest.Request.Content, IMASFloatRoutedInputContent)
    End Function

    Private Shared Function HasCapability(record As DRAVOLIOFloatLifecycleRecord,
                                           capability As DRAVOLIOFloatCapabilities) As Boolean
        If record Is Nothing Then Return False
        If record.ResolvedRequest Is Nothing Then Return False
        If record.ResolvedRequest.Descriptor Is Nothing Then Return False

        ' HasFlag is True only when every bit of the requested capability is set on the
        ' descriptor.
        Return record.ResolvedRequest.Descriptor.Capabilities.HasFlag(capability)
    End Function

    ' ============================================================
    ' Ordering
    ' ============================================================

    Private Function IsAboveForRouting(candidate As DRAVOLIOFloatLifecycleRecord,
                                       currentBest As DRAVOLIOFloatLifecycleRecord) As Boolean
        If candidate Is Nothing OrElse candidate.Handle Is Nothing Then Return False

        If currentBest Is Nothing OrElse currentBest.Handle Is Nothing Then
            Return True
        End If

        If candidate.Handle.Layer <> currentBest.Handle.Layer Then
            Return candidate.Handle.Layer > currentBest.Handle.Layer
        End If

        Return GetHostOrderIndex(candidate.Handle) > GetHostOrderIndex(currentBest.Handle)
    End Function

    ''' <summary>
    ''' This is a linear scan that is repeated for both handles on each comparison, so the finders
    ''' grow quadratically with the number of host records. Returns -1 when the handle is absent.
    ''' </summary>
    Private Function GetHostOrderIndex(handle As DRAVOLIOFloatHandle) As Integer
        If handle Is Nothing Then Return -1

        Dim records = _host.State.Records
        For i As Integer = 0 To records.Count - 1
            Dim record = records(i)

            If record IsNot Nothing AndAlso
               record.Handle IsNot Nothing AndAlso
               IsSameHandle(record.Handle, handle) Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' True while any slot's current record is Open or Opening, whatever its input settings.
    ''' </summary>
    Public Function HasAnyFloatVisual() As Boolean
        SyncLock _state.SyncRoot
            For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                If slotState Is Nothing Then Continue For
                If slotState.Current Is Nothing Then Continue For

                If IsVisualLifecycleState(slotState.Current.State) Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Checks only the lifecycle state and the ModalBlocking capability; the input policy is not
    ''' consulted.
    ''' </summary>
    Public Function HasBlockingFloat() As Boolean
        SyncLock _state.SyncRoot
            For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                If slotState Is Nothing Then Continue For
                If slotState.Current Is Nothing Then Continue For

                Dim record = slotState.Current

                If IsVisualLifecycleState(record.State) AndAlso
                   HasCapability(record, DRAVOLIOFloatCapabilities.ModalBlocking) Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ' ============================================================
    ' Types
    ' ============================================================

    Private Shared Function IsVisualLifecycleState(state As DRAVOLIOFloatLifecycleState) As Boolean
        Return state = DRAVOLIOFloatLifecycleState.Open OrElse
               state = DRAVOLIOFloatLifecycleState.Opening
    End Function

    Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle,
                                         right As DRAVOLIOFloatHandle) As Boolean
        ' Two null handles are not treated as the same, and a handle matches only when both Id and
        ' Generation agree.
        If left Is Nothing OrElse right Is Nothing Then Return False

        Return left.Id = right.Id AndAlso
               left.Generation = right.Generation
    End Function

    ''' <summary>
    ''' Carries the outside-press decision from the locked prepare step to the unlocked
    ''' ExecuteOutsidePointerWork step.
    ''' </summary>
    Private NotInheritable Class OutsidePointerWork
        Public Property Handle As DRAVOLIOFloatHandle
        Public Property ShouldClose As Boolean
        Public Property Swallow As Boolean
    End Class
End Class
End Namespace
