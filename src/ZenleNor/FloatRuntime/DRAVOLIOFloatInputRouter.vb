' Routes pointer, wheel, key, text and IME input to the floats tracked in the shared runtime
' state, and answers queries about which floats are visible, blocking or interactive. Each Route
' method first picks one target record while holding the state's SyncRoot. It ranks candidates by
' hit testing, outside-pointer policy, modal blocking, focus ownership and stacking order
' (IsAboveForRouting). The content callback is then invoked after the lock is released, and any
' exception it throws is swallowed and mapped to a fixed result. Pointer capture is a single
' handle: RoutePointerDown sets it, move and up events follow it, and an up event, host focus loss
' or an outside-pointer close clears it. Outside-pointer decisions are captured as
' OutsidePointerWork snapshots under the lock and carried out through the coordinator afterwards.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.FloatRuntime
''' <summary>
''' DRAVOLIOFloat 输入路由器。
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatInputRouter

    ''' <summary>
    ''' Used only to close floats, either for the Escape key or for a pointer press outside a float.
    ''' </summary>
    Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator
    ''' <summary>
    ''' Its SyncRoot guards every record lookup in this class, and its slot states supply the
    ''' current record of each slot for handle and capture resolution.
    ''' </summary>
    Private ReadOnly _state As DRAVOLIOFloatRuntimeState
    ''' <summary>
    ''' host.State.Records is the list scanned for hit testing and stacking, and a record's index in
    ''' it is the final tiebreaker in IsAboveForRouting.
    ''' </summary>
    Private ReadOnly _host As DRAVOLIOFloatHost
    ''' <summary>
    ''' Supplies the focus owner that keyboard and text routing prefer, and is cleared when the host
    ''' loses focus.
    ''' </summary>
    Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager

    ''' <summary>
    ''' Handle of the float that received the last accepted pointer press; while it resolves to a
    ''' current Open or Opening record, moves and releases go to it regardless of pointer position.
    ''' </summary>
    Private _capturedPointerHandle As DRAVOLIOFloatHandle

    ''' <summary>
    ''' All four dependencies are required, so the rest of the class never null-checks these fields.
    ''' </summary>
    Friend Sub New(
        coordinator As DRAVOLIOFloatCoordinator,
        state As DRAVOLIOFloatRuntimeState,
        host As DRAVOLIOFloatHost,
        focusManager As DRAVOLIOFloatFocusManager)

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

    ''' <summary>
    ''' Target order is the captured record first, then the higher-ranked of the hit record and the
    ''' topmost outside-swallowing record, then the topmost modal-blocking record. The blocking
    ''' fallback means a move over empty space is still consumed while a blocking float is visible.
    ''' NotHandled is returned when no target exists or the target's capability or policy rejects
    ''' pointer input.
    ''' </summary>
    Friend Function RoutePointerMove(ctx As JalriRexContext, ptPx As SKPoint) As DRAVOLIOFloatPointerMoveRoutingResult
        If ctx Is Nothing Then
            Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
        End If

        Dim content As IMASFloatRoutedInputContent = Nothing

        ' The lock covers only target selection; the content callback below runs after it is
        ' released.
        SyncLock _state.SyncRoot
            Dim record As DRAVOLIOFloatLifecycleRecord = FindCapturedPointerRecord()

            If record Is Nothing Then
                Dim hitRecord As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecordAt(ctx, ptPx)
                ' Passing False limits this to records that swallow outside pointers, so floats
                ' that merely close on an outside press do not take moves that land outside them.
                Dim outsideRecord As DRAVOLIOFloatLifecycleRecord = FindTopOutsidePointerPolicyRecord(ctx, ptPx, False)

                If outsideRecord IsNot Nothing AndAlso IsAboveForRouting(outsideRecord, hitRecord) Then
                    record = outsideRecord
                Else
                    record = hitRecord
                End If
            End If

            If record Is Nothing Then
                ' A blocking float receives the move even though the pointer is not over it.
                record = FindTopBlockingPointerRecord()
            End If

            If record Is Nothing Then
                Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not policy.AcceptsPointerInput Then
                Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
            End If

            content = GetRoutedInputContent(record)
        End SyncLock

        ' The target accepted pointer input but its content has no routed-input interface, so the
        ' move counts as handled with no visual change.
        If content Is Nothing Then
            Return DRAVOLIOFloatPointerMoveRoutingResult.HandledResult(False)
        End If

        Try
            ' Change-aware content reports whether its visuals changed; all other content is
            ' assumed to have changed, hence True below.
            Dim changeAware As IMASFloatPointerMoveChangeAwareContent = TryCast(content, IMASFloatPointerMoveChangeAwareContent)
            If changeAware IsNot Nothing Then
                Return DRAVOLIOFloatPointerMoveRoutingResult.HandledResult(changeAware.PointerMoveFloatVisualChanged(ctx, ptPx))
            End If

            content.PointerMoveFloat(ctx, ptPx)
            Return DRAVOLIOFloatPointerMoveRoutingResult.HandledResult(True)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RoutePointerMove")
            Return DRAVOLIOFloatPointerMoveRoutingResult.HandledResult(True)
        End Try
    End Function

    ''' <summary>
    ''' Capture and the blocking fallback are not consulted on a press. An outside-policy record
    ''' that ranks above the hit record gets outside-pointer work. When nothing is hit, the topmost
    ''' pointer-accepting float gets outside-pointer work. Otherwise the hit record is captured and
    ''' receives the press. For example, when a close-on-outside popup is open and the press lands
    ''' on empty space, hitRecord is Nothing, outsideRecord is the popup, and the popup is closed.
    ''' </summary>
    Friend Function RoutePointerDown(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        Dim outsideWork As OutsidePointerWork = Nothing
        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim hitRecord As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecordAt(ctx, ptPx)
            ' True also admits records that close on an outside press, which makes pressing
            ' outside a dismissible float trigger its dismissal.
            Dim outsideRecord As DRAVOLIOFloatLifecycleRecord = FindTopOutsidePointerPolicyRecord(ctx, ptPx, True)

            If outsideRecord IsNot Nothing AndAlso IsAboveForRouting(outsideRecord, hitRecord) Then
                outsideWork = PrepareOutsidePointerToRecord(outsideRecord)
            ElseIf hitRecord Is Nothing Then
                ' Reached only when neither a hit nor an outside-policy record exists. The chosen
                ' record's own close and swallow flags then decide the result.
                outsideWork = PrepareOutsidePointerToTopRecord()
            Else
                Dim policy As IMASFloatInputPolicy = GetInputPolicy(hitRecord)
                If policy Is Nothing OrElse Not HasCapability(hitRecord, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not policy.AcceptsPointerInput Then
                    Return False
                End If

                ' Capture is taken before delivery, so the following moves and the release go to
                ' this record even if the pointer leaves its bounds.
                CapturePointer(hitRecord.Handle)
                content = GetRoutedInputContent(hitRecord)
            End If
        End SyncLock

        ' The prepared work, including any coordinator Close call, runs after SyncRoot has been
        ' released.
        If outsideWork IsNot Nothing Then
            Return ExecuteOutsidePointerWork(outsideWork)
        End If

        ' The press is consumed even without routed content, and the capture set above stays in
        ' place.
        If content Is Nothing Then
            Return True
        End If

        Try
            Return content.PointerDownFloat(ctx, ptPx, button)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RoutePointerDown")
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Target selection matches RoutePointerMove. Capture is cleared immediately when no target
    ''' exists or the target rejects pointer input, and in both cases the method returns False.
    ''' </summary>
    Friend Function RoutePointerUp(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        Dim content As IMASFloatRoutedInputContent = Nothing
        Dim releaseCaptureAfter As Boolean = False

        SyncLock _state.SyncRoot
            Dim record As DRAVOLIOFloatLifecycleRecord = FindCapturedPointerRecord()
            ' Remembered so that capture is released only when the release arrived through
            ' capture, and only after the callback, leaving capture in effect while PointerUpFloat
            ' runs.
            Dim wasCaptured As Boolean = record IsNot Nothing

            If record Is Nothing Then
                Dim hitRecord As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecordAt(ctx, ptPx)
                Dim outsideRecord As DRAVOLIOFloatLifecycleRecord = FindTopOutsidePointerPolicyRecord(ctx, ptPx, False)

                If outsideRecord IsNot Nothing AndAlso IsAboveForRouting(outsideRecord, hitRecord) Then
                    record = outsideRecord
                Else
                    record = hitRecord
                End If
            End If

            If record Is Nothing Then
                record = FindTopBlockingPointerRecord()
            End If

            If record Is Nothing Then
                ' Clears any leftover capture, since no float can take this release.
                ReleasePointerCapture()
                Return False
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not policy.AcceptsPointerInput Then
                ReleasePointerCapture()
                Return False
            End If

            content = GetRoutedInputContent(record)
            releaseCaptureAfter = wasCaptured

            ' Without routed content the release is still consumed, and a capture that routed it
            ' is ended here because the Finally block below is never reached.
            If content Is Nothing Then
                If wasCaptured Then
                    ReleasePointerCapture()
                End If
                Return True
            End If
        End SyncLock

        Try
            content.PointerUpFloat(ctx, ptPx, button)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RoutePointerUp")
        Finally
            If releaseCaptureAfter Then
                SyncLock _state.SyncRoot
                    ReleasePointerCapture()
                End SyncLock
            End If
        End Try

        ' True is returned after any delivery attempt, including one that threw.
        Return True
    End Function

    ''' <summary>
    ''' Wheel events ignore capture and pick between the hit record and the topmost
    ''' outside-swallowing record.
    ''' </summary>
    Friend Function RoutePointerWheel(ctx As JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim hitRecord As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecordAt(ctx, ptPx)
            Dim outsideRecord As DRAVOLIOFloatLifecycleRecord = FindTopOutsidePointerPolicyRecord(ctx, ptPx, False)
            Dim targetRecord As DRAVOLIOFloatLifecycleRecord = Nothing

            If outsideRecord IsNot Nothing AndAlso IsAboveForRouting(outsideRecord, hitRecord) Then
                targetRecord = outsideRecord
            Else
                targetRecord = hitRecord
            End If

            If targetRecord Is Nothing Then
                ' With no target, a visible blocking float consumes the wheel without delivering
                ' it to any content; otherwise the wheel is not handled.
                Return FindTopBlockingPointerRecord() IsNot Nothing
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(targetRecord)
            If policy Is Nothing OrElse Not HasCapability(targetRecord, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not policy.AcceptsPointerInput Then
                Return False
            End If

            content = GetRoutedInputContent(targetRecord)
        End SyncLock

        If content Is Nothing Then
            Return True
        End If

        Try
            Return content.PointerWheelFloat(ctx, ptPx, delta)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RoutePointerWheel")
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Escape first tries to close the keyboard target when both its descriptor and its policy
    ''' allow escape dismissal. If no handle qualifies or Close returns False, Escape falls through
    ''' and is delivered as an ordinary key. The target is looked up again in the second lock
    ''' section, after the close attempt.
    ''' </summary>
    Friend Function RouteKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        If keyCode = Keys.Escape Then
            Dim escapeHandle As DRAVOLIOFloatHandle = Nothing

            SyncLock _state.SyncRoot
                escapeHandle = FindEscapeCloseHandle()
            End SyncLock

            ' Close is called with SyncRoot released.
            If escapeHandle IsNot Nothing AndAlso _coordinator.Close(escapeHandle, DRAVOLIOFloatCloseReason.EscapeKey, False) Then
                Return True
            End If
        End If

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim record As DRAVOLIOFloatLifecycleRecord = FindTopKeyboardRecord()
            If record Is Nothing Then
                Return False
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) OrElse Not policy.AcceptsKeyboardInput Then
                Return False
            End If

            content = GetRoutedInputContent(record)
        End SyncLock

        ' Keyboard-accepting content without routed input still consumes the key.
        If content Is Nothing Then
            Return True
        End If

        Try
            Return content.KeyDownFloat(ctx, keyCode)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RouteKeyDown")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same target lookup and checks as RouteKeyDown, without the Escape handling.
    ''' </summary>
    Friend Function RouteKeyUp(ctx As JalriRexContext, keyCode As Keys) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim record As DRAVOLIOFloatLifecycleRecord = FindTopKeyboardRecord()
            If record Is Nothing Then
                Return False
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) OrElse Not policy.AcceptsKeyboardInput Then
                Return False
            End If

            content = GetRoutedInputContent(record)
        End SyncLock

        If content Is Nothing Then
            Return True
        End If

        Try
            Return content.KeyUpFloat(ctx, keyCode)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RouteKeyUp")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Null or empty text is rejected before any lock is taken. The target comes from
    ''' FindTopTextRecord, which prefers the focused float.
    ''' </summary>
    Friend Function RouteTextInput(ctx As JalriRexContext, text As String) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(text) Then
            Return False
        End If

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim record As DRAVOLIOFloatLifecycleRecord = FindTopTextRecord()
            If record Is Nothing Then
                Return False
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.TextInput) OrElse Not policy.AcceptsTextInput Then
                Return False
            End If

            content = GetRoutedInputContent(record)
        End SyncLock

        If content Is Nothing Then
            Return True
        End If

        Try
            Return content.TextInputFloat(ctx, text)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RouteTextInput")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same target as RouteTextInput. Missing routed content returns False here rather
    ''' than True, leaving the message unhandled.
    ''' </summary>
    Friend Function RouteWin32ImeMessage(ctx As JalriRexContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        Dim content As IMASFloatRoutedInputContent = Nothing

        SyncLock _state.SyncRoot
            Dim record As DRAVOLIOFloatLifecycleRecord = FindTopTextRecord()
            If record Is Nothing Then
                Return False
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.TextInput) OrElse Not policy.AcceptsTextInput Then
                Return False
            End If

            content = GetRoutedInputContent(record)
        End SyncLock

        If content Is Nothing Then
            Return False
        End If

        Try
            Return content.Win32ImeMessageFloat(ctx, hwnd, message, wParam, lParam)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.RouteWin32ImeMessage")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Capture and focus owner are cleared together under the lock, so later input resolves its
    ''' targets from scratch.
    ''' </summary>
    Friend Sub HostLostFocus()
        SyncLock _state.SyncRoot
            ReleasePointerCapture()
            _focusManager.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Performs the Escape close from RouteKeyDown alone and returns the coordinator's Close
    ''' result, with no fallback key delivery.
    ''' </summary>
    Friend Function RouteEscapeKey() As Boolean
        Dim escapeHandle As DRAVOLIOFloatHandle = Nothing

        SyncLock _state.SyncRoot
            escapeHandle = FindEscapeCloseHandle()
        End SyncLock

        If escapeHandle Is Nothing Then
            Return False
        End If

        Return _coordinator.Close(escapeHandle, DRAVOLIOFloatCloseReason.EscapeKey, False)
    End Function

    ''' <summary>
    ''' Applies the outside-pointer policy of a slot's current record without any hit test or
    ''' lifecycle-state check. It returns False when the slot is unknown or empty.
    ''' </summary>
    Friend Function RouteOutsidePointerForSlot(slot As DRAVOLIOFloatSlot) As Boolean
        Dim work As OutsidePointerWork = Nothing

        SyncLock _state.SyncRoot
            Dim slotState As DRAVOLIOFloatSlotState = _state.GetSlotState(slot)
            If slotState Is Nothing OrElse slotState.Current Is Nothing Then
                Return False
            End If

            work = PrepareOutsidePointerToRecord(slotState.Current)
        End SyncLock

        Return ExecuteOutsidePointerWork(work)
    End Function

    ''' <summary>
    ''' Searches the current record of each slot for a handle with the same Id and Generation and
    ''' stops at the first match. When nothing matches, work stays Nothing and the execution step
    ''' returns False.
    ''' </summary>
    Friend Function RouteOutsidePointerToHandle(handle As DRAVOLIOFloatHandle) As Boolean
        If handle Is Nothing Then
            Return False
        End If

        Dim work As OutsidePointerWork = Nothing

        SyncLock _state.SyncRoot
            For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                If slotState IsNot Nothing AndAlso slotState.Current IsNot Nothing AndAlso IsSameHandle(slotState.Current.Handle, handle) Then
                    work = PrepareOutsidePointerToRecord(slotState.Current)
                    Exit For
                End If
            Next
        End SyncLock

        Return ExecuteOutsidePointerWork(work)
    End Function

    ''' <summary>
    ''' True when some current Open record accepts at least one input kind, with the descriptor
    ''' capability and the content policy agreeing for that kind. Records that are still Opening do
    ''' not count.
    ''' </summary>
    Friend Function HasInteractiveFloat() As Boolean
        SyncLock _state.SyncRoot
            For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                If slotState Is Nothing OrElse slotState.Current Is Nothing Then
                    Continue For
                End If

                Dim record As DRAVOLIOFloatLifecycleRecord = slotState.Current
                If record.State <> DRAVOLIOFloatLifecycleState.Open Then
                    Continue For
                End If

                Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
                If policy Is Nothing Then
                    Continue For
                End If

                If (HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) AndAlso policy.AcceptsPointerInput) OrElse
                   (HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) AndAlso policy.AcceptsKeyboardInput) OrElse
                   (HasCapability(record, DRAVOLIOFloatCapabilities.TextInput) AndAlso policy.AcceptsTextInput) Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Mirrors the non-capture target sources used by RoutePointerMove: a hit float, a float that
    ''' swallows outside pointers, or a visible blocking float.
    ''' </summary>
    Friend Function IsPointerOwnedByFloat(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        SyncLock _state.SyncRoot
            If FindTopPointerRecordAt(ctx, ptPx) IsNot Nothing Then
                Return True
            End If

            If FindTopOutsidePointerPolicyRecord(ctx, ptPx, False) IsNot Nothing Then
                Return True
            End If

            Return FindTopBlockingPointerRecord() IsNot Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' The record must be the keyboard target, must carry both the EscapeDismiss capability and
    ''' CloseOnEscape in its policy, and must accept keyboard input. Callers hold SyncRoot.
    ''' </summary>
    Private Function FindEscapeCloseHandle() As DRAVOLIOFloatHandle
        Dim record As DRAVOLIOFloatLifecycleRecord = FindTopKeyboardRecord()
        If record Is Nothing Then
            Return Nothing
        End If

        Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
        If policy Is Nothing Then
            Return Nothing
        End If

        If Not HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) OrElse Not policy.AcceptsKeyboardInput Then
            Return Nothing
        End If

        If Not HasCapability(record, DRAVOLIOFloatCapabilities.EscapeDismiss) OrElse Not policy.CloseOnEscape Then
            Return Nothing
        End If

        Return record.Handle
    End Function

    ''' <summary>
    ''' The topmost pointer-accepting Open record, chosen without regard to the pointer position.
    ''' </summary>
    Private Function PrepareOutsidePointerToTopRecord() As OutsidePointerWork
        Dim record As DRAVOLIOFloatLifecycleRecord = FindTopPointerRecord()
        If record Is Nothing Then
            Return Nothing
        End If

        Return PrepareOutsidePointerToRecord(record)
    End Function

    ''' <summary>
    ''' Copies the handle and flags while the lock is held, so the execution step reads only this
    ''' snapshot. ShouldClose needs both the policy flag and the OutsideDismiss capability; for
    ''' example, CloseOnOutsidePointer without OutsideDismiss yields ShouldClose False, and the
    ''' result then depends on Swallow alone.
    ''' </summary>
    Private Function PrepareOutsidePointerToRecord(record As DRAVOLIOFloatLifecycleRecord) As OutsidePointerWork
        If record Is Nothing Then
            Return Nothing
        End If

        Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
        If policy Is Nothing Then
            Return Nothing
        End If

        Dim shouldClose As Boolean = policy.CloseOnOutsidePointer AndAlso HasCapability(record, DRAVOLIOFloatCapabilities.OutsideDismiss)

        Return New OutsidePointerWork With {
            .Handle = record.Handle,
            .ShouldClose = shouldClose,
            .Swallow = policy.SwallowOutsidePointer
        }
    End Function

    ''' <summary>
    ''' Results: no work gives False, work that does not close gives Swallow, a successful close
    ''' gives True, and a refused close gives Swallow. After a successful close, capture is dropped
    ''' only when it pointed at the closed handle.
    ''' </summary>
    Private Function ExecuteOutsidePointerWork(work As OutsidePointerWork) As Boolean
        If work Is Nothing Then
            Return False
        End If

        If Not work.ShouldClose Then
            Return work.Swallow
        End If

        If _coordinator.Close(work.Handle, DRAVOLIOFloatCloseReason.OutsidePointer, False) Then
            ReleasePointerCaptureIfSame(work.Handle)
            Return True
        End If

        Return work.Swallow
    End Function

    ''' <summary>
    ''' Candidates are Open, accept pointer input, and either swallow outside pointers or, when
    ''' includeCloseOnOutside is True, can be dismissed by an outside press. A candidate qualifies
    ''' only if it has bounds and the point misses it, and the highest-ranked qualifier wins.
    ''' Because IsRecordHit returns False for empty or zero-size bounds, such a record counts as
    ''' missed at every point.
    ''' </summary>
    Private Function FindTopOutsidePointerPolicyRecord(ctx As JalriRexContext, ptPx As SKPoint, includeCloseOnOutside As Boolean) As DRAVOLIOFloatLifecycleRecord
        If ctx Is Nothing Then
            Return Nothing
        End If

        Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
                Continue For
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not policy.AcceptsPointerInput Then
                Continue For
            End If

            If policy.SwallowOutsidePointer OrElse
               (includeCloseOnOutside AndAlso policy.CloseOnOutsidePointer AndAlso HasCapability(record, DRAVOLIOFloatCapabilities.OutsideDismiss)) Then

                Dim boundsPx As SKRect = SKRect.Empty
                If _host.State.TryGetBoundsPx(record.Handle, boundsPx) AndAlso
                   Not IsRecordHit(ctx, record, boundsPx, ptPx) AndAlso
                   IsAboveForRouting(record, best) Then
                    best = record
                End If
            End If
        Next

        Return best
    End Function

    ''' <summary>
    ''' The rectangle test runs first, and content is asked only for points inside it; for example,
    ''' bounds 0,0 to 100,50 and point 120,10 return False without calling HitTestFloat. Content
    ''' without routed input is hit across its whole rectangle, and a throwing hit test counts as a
    ''' miss.
    ''' </summary>
    Private Function IsRecordHit(ctx As JalriRexContext, record As DRAVOLIOFloatLifecycleRecord, boundsPx As SKRect, ptPx As SKPoint) As Boolean
        If record Is Nothing Then
            Return False
        End If

        If boundsPx.IsEmpty OrElse boundsPx.Width <= 0F OrElse boundsPx.Height <= 0F Then
            Return False
        End If

        If Not boundsPx.Contains(ptPx.X, ptPx.Y) Then
            Return False
        End If

        Dim content As IMASFloatRoutedInputContent = GetRoutedInputContent(record)
        If content Is Nothing Then
            Return True
        End If

        Try
            Return content.HitTestFloat(ctx, boundsPx, ptPx)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFloatInputRouter.HitTesting.IsRecordHit")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest-ranked Open, pointer-accepting record that has bounds and passes
    ''' IsRecordHit at the point.
    ''' </summary>
    Private Function FindTopPointerRecordAt(ctx As JalriRexContext, ptPx As SKPoint) As DRAVOLIOFloatLifecycleRecord
        Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
                Continue For
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy Is Nothing OrElse Not HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) OrElse Not policy.AcceptsPointerInput Then
                Continue For
            End If

            Dim boundsPx As SKRect = SKRect.Empty
            If _host.State.TryGetBoundsPx(record.Handle, boundsPx) AndAlso
               IsRecordHit(ctx, record, boundsPx, ptPx) AndAlso
               IsAboveForRouting(record, best) Then
                best = record
            End If
        Next

        Return best
    End Function

    ''' <summary>
    ''' Ranks every Open, pointer-accepting record with no position test at all.
    ''' </summary>
    Private Function FindTopPointerRecord() As DRAVOLIOFloatLifecycleRecord
        Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
                Continue For
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy IsNot Nothing AndAlso
               HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) AndAlso
               policy.AcceptsPointerInput AndAlso
               IsAboveForRouting(record, best) Then
                best = record
            End If
        Next

        Return best
    End Function

    ''' <summary>
    ''' Accepts Opening as well as Open records, so a modal float that is still opening already
    ''' blocks. The record also needs the ModalBlocking capability and must accept pointer input.
    ''' </summary>
    Private Function FindTopBlockingPointerRecord() As DRAVOLIOFloatLifecycleRecord
        Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing OrElse record.Handle Is Nothing OrElse
               Not IsVisualLifecycleState(record.State) OrElse
               Not HasCapability(record, DRAVOLIOFloatCapabilities.ModalBlocking) Then
                Continue For
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy IsNot Nothing AndAlso
               HasCapability(record, DRAVOLIOFloatCapabilities.PointerInput) AndAlso
               policy.AcceptsPointerInput AndAlso
               IsAboveForRouting(record, best) Then
                best = record
            End If
        Next

        Return best
    End Function

    ''' <summary>
    ''' The focus owner wins if it resolves to a current Open or Opening record, accepts keyboard
    ''' input and the focus manager approves it. Otherwise the highest-ranked Open
    ''' keyboard-accepting record from the host list is used, so an Opening float can be the target
    ''' only through focus.
    ''' </summary>
    Private Function FindTopKeyboardRecord() As DRAVOLIOFloatLifecycleRecord
        Dim focusOwner As DRAVOLIOFloatHandle = _focusManager.CurrentFocusOwner

        If focusOwner IsNot Nothing Then
            Dim focusedRecord As DRAVOLIOFloatLifecycleRecord = FindCurrentRecordByHandle(focusOwner)
            If focusedRecord IsNot Nothing Then
                Dim focusedPolicy As IMASFloatInputPolicy = GetInputPolicy(focusedRecord)
                If focusedPolicy IsNot Nothing AndAlso
                   HasCapability(focusedRecord, DRAVOLIOFloatCapabilities.KeyboardInput) AndAlso
                   focusedPolicy.AcceptsKeyboardInput AndAlso
                   _focusManager.ShouldRouteKeyboardTo(focusedRecord) Then
                    Return focusedRecord
                End If
            End If
        End If

        Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
                Continue For
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy IsNot Nothing AndAlso
               HasCapability(record, DRAVOLIOFloatCapabilities.KeyboardInput) AndAlso
               policy.AcceptsKeyboardInput AndAlso
               IsAboveForRouting(record, best) Then
                best = record
            End If
        Next

        Return best
    End Function

    ''' <summary>
    ''' Same as FindTopKeyboardRecord but checks the text capability and policy; the focus manager's
    ''' keyboard approval still gates the focused record.
    ''' </summary>
    Private Function FindTopTextRecord() As DRAVOLIOFloatLifecycleRecord
        Dim focusOwner As DRAVOLIOFloatHandle = _focusManager.CurrentFocusOwner

        If focusOwner IsNot Nothing Then
            Dim focusedRecord As DRAVOLIOFloatLifecycleRecord = FindCurrentRecordByHandle(focusOwner)
            If focusedRecord IsNot Nothing Then
                Dim focusedPolicy As IMASFloatInputPolicy = GetInputPolicy(focusedRecord)
                If focusedPolicy IsNot Nothing AndAlso
                   HasCapability(focusedRecord, DRAVOLIOFloatCapabilities.TextInput) AndAlso
                   focusedPolicy.AcceptsTextInput AndAlso
                   _focusManager.ShouldRouteKeyboardTo(focusedRecord) Then
                    Return focusedRecord
                End If
            End If
        End If

        Dim best As DRAVOLIOFloatLifecycleRecord = Nothing

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record Is Nothing OrElse record.Handle Is Nothing OrElse record.State <> DRAVOLIOFloatLifecycleState.Open Then
                Continue For
            End If

            Dim policy As IMASFloatInputPolicy = GetInputPolicy(record)
            If policy IsNot Nothing AndAlso
               HasCapability(record, DRAVOLIOFloatCapabilities.TextInput) AndAlso
               policy.AcceptsTextInput AndAlso
               IsAboveForRouting(record, best) Then
                best = record
            End If
        Next

        Return best
    End Function

    ''' <summary>
    ''' If the captured handle no longer matches a current Open or Opening record, for example
    ''' because its slot now holds a newer generation, capture is cleared as a side effect and
    ''' Nothing is returned.
    ''' </summary>
    Private Function FindCapturedPointerRecord() As DRAVOLIOFloatLifecycleRecord
        If _capturedPointerHandle Is Nothing Then
            Return Nothing
        End If

        Dim record As DRAVOLIOFloatLifecycleRecord = FindCurrentRecordByHandle(_capturedPointerHandle)
        If record Is Nothing Then
            ReleasePointerCapture()
            Return Nothing
        End If

        Return record
    End Function

    ''' <summary>
    ''' Searches the current record of each slot rather than the host list, and accepts only Open or
    ''' Opening records.
    ''' </summary>
    Private Function FindCurrentRecordByHandle(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLifecycleRecord
        If handle Is Nothing Then
            Return Nothing
        End If

        For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
            If slotState Is Nothing OrElse slotState.Current Is Nothing Then
                Continue For
            End If

            Dim record As DRAVOLIOFloatLifecycleRecord = slotState.Current
            If record.State <> DRAVOLIOFloatLifecycleState.Open AndAlso record.State <> DRAVOLIOFloatLifecycleState.Opening Then
                Continue For
            End If

            If IsSameHandle(record.Handle, handle) Then
                Return record
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing handle clears capture instead of setting it.
    ''' </summary>
    Private Sub CapturePointer(handle As DRAVOLIOFloatHandle)
        If handle Is Nothing Then
            _capturedPointerHandle = Nothing
            Return
        End If

        _capturedPointerHandle = handle
    End Sub

    Private Sub ReleasePointerCapture()
        _capturedPointerHandle = Nothing
    End Sub

    ''' <summary>
    ''' A close of some other float leaves an existing capture untouched.
    ''' </summary>
    Private Sub ReleasePointerCaptureIfSame(handle As DRAVOLIOFloatHandle)
        If _capturedPointerHandle IsNot Nothing AndAlso handle IsNot Nothing AndAlso IsSameHandle(_capturedPointerHandle, handle) Then
            _capturedPointerHandle = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The policy is the request content itself viewed through the policy interface. Content that
    ''' does not implement it yields Nothing, which every caller treats as accepting no input.
    ''' </summary>
    Private Shared Function GetInputPolicy(record As DRAVOLIOFloatLifecycleRecord) As IMASFloatInputPolicy
        If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
            Return Nothing
        End If

        Return TryCast(record.ResolvedRequest.Request.Content, IMASFloatInputPolicy)
    End Function

    ''' <summary>
    ''' Casts the same content object to the routed interface. Content can expose a policy without
    ''' routed input, and callers then consume the event without delivering it.
    ''' </summary>
    Private Shared Function GetRoutedInputContent(record As DRAVOLIOFloatLifecycleRecord) As IMASFloatRoutedInputContent
        If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
            Return Nothing
        End If

        Return TryCast(record.ResolvedRequest.Request.Content, IMASFloatRoutedInputContent)
    End Function

    ''' <summary>
    ''' Capabilities come from the descriptor, independently of the content policy; the input checks
    ''' throughout this class require both to agree.
    ''' </summary>
    Private Shared Function HasCapability(record As DRAVOLIOFloatLifecycleRecord, capability As DRAVOLIOFloatCapabilities) As Boolean
        If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Descriptor Is Nothing Then
            Return False
        End If

        Return record.ResolvedRequest.Descriptor.Capabilities.HasFlag(capability)
    End Function

    ''' <summary>
    ''' Ranking: a descendant float beats its ancestor whatever their layers, then a higher Layer
    ''' wins, then a later index in the host list wins. For example, a child popup on layer 1 still
    ''' outranks its parent on layer 3. A Nothing candidate never wins, and a Nothing best always
    ''' loses. Equal layer and equal index return False, so the earlier best is kept.
    ''' </summary>
    Private Function IsAboveForRouting(candidate As DRAVOLIOFloatLifecycleRecord, currentBest As DRAVOLIOFloatLifecycleRecord) As Boolean
        If candidate Is Nothing OrElse candidate.Handle Is Nothing Then
            Return False
        End If

        If currentBest Is Nothing OrElse currentBest.Handle Is Nothing Then
            Return True
        End If

        Dim candidateIsDescendant As Boolean = IsDescendantOf(candidate, currentBest)
        Dim bestIsDescendant As Boolean = IsDescendantOf(currentBest, candidate)

        If candidateIsDescendant <> bestIsDescendant Then
            Return candidateIsDescendant
        End If

        If candidate.Handle.Layer <> currentBest.Handle.Layer Then
            Return candidate.Handle.Layer > currentBest.Handle.Layer
        End If

        Return GetHostOrderIndex(candidate.Handle) > GetHostOrderIndex(currentBest.Handle)
    End Function

    ''' <summary>
    ''' Walks parent handles through the host list and compares up to 16 ancestors, which also
    ''' bounds a cyclic chain. The walk stops early when a parent record is missing. A record is
    ''' never its own descendant.
    ''' </summary>
    Private Function IsDescendantOf(candidate As DRAVOLIOFloatLifecycleRecord, possibleAncestor As DRAVOLIOFloatLifecycleRecord) As Boolean
        If candidate Is Nothing OrElse candidate.Handle Is Nothing Then
            Return False
        End If

        If possibleAncestor Is Nothing OrElse possibleAncestor.Handle Is Nothing Then
            Return False
        End If

        If Object.ReferenceEquals(candidate, possibleAncestor) Then
            Return False
        End If

        Dim parentHandle As DRAVOLIOFloatHandle = GetParentHandle(candidate)
        Dim depth As Integer = 0

        Do While parentHandle IsNot Nothing AndAlso depth < 16
            If IsSameHandle(parentHandle, possibleAncestor.Handle) Then
                Return True
            End If

            Dim parentRecord As DRAVOLIOFloatLifecycleRecord = FindHostedRecordByHandle(parentHandle)
            If parentRecord Is Nothing Then
                Exit Do
            End If

            parentHandle = GetParentHandle(parentRecord)
            depth += 1
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Looks in the host list, which unlike FindCurrentRecordByHandle ignores lifecycle state.
    ''' </summary>
    Private Function FindHostedRecordByHandle(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLifecycleRecord
        If handle Is Nothing Then
            Return Nothing
        End If

        For Each record As DRAVOLIOFloatLifecycleRecord In _host.State.Records
            If record IsNot Nothing AndAlso record.Handle IsNot Nothing AndAlso IsSameHandle(record.Handle, handle) Then
                Return record
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only requests scoped to ParentFloat report a parent; for every other scope the nesting chain
    ''' ends here.
    ''' </summary>
    Private Shared Function GetParentHandle(record As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatHandle
        If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
            Return Nothing
        End If

        If record.ResolvedRequest.Scope <> DRAVOLIOFloatScope.ParentFloat Then
            Return Nothing
        End If

        Return record.ResolvedRequest.Request.ParentHandle
    End Function

    ''' <summary>
    ''' Returns -1 for a handle that is absent from the host list, so such a record never wins the
    ''' index tiebreak against a present one.
    ''' </summary>
    Private Function GetHostOrderIndex(handle As DRAVOLIOFloatHandle) As Integer
        If handle Is Nothing Then
            Return -1
        End If

        Dim records As IReadOnlyList(Of DRAVOLIOFloatLifecycleRecord) = _host.State.Records

        For index As Integer = 0 To records.Count - 1
            Dim record As DRAVOLIOFloatLifecycleRecord = records(index)
            If record IsNot Nothing AndAlso record.Handle IsNot Nothing AndAlso IsSameHandle(record.Handle, handle) Then
                Return index
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' True when any slot's current record is Open or Opening, without regard to its input policy.
    ''' </summary>
    Friend Function HasAnyFloatVisual() As Boolean
        SyncLock _state.SyncRoot
            For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                If slotState IsNot Nothing AndAlso slotState.Current IsNot Nothing AndAlso IsVisualLifecycleState(slotState.Current.State) Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Unlike FindTopBlockingPointerRecord, this does not require the blocking float to accept
    ''' pointer input.
    ''' </summary>
    Friend Function HasBlockingFloat() As Boolean
        SyncLock _state.SyncRoot
            For Each slotState As DRAVOLIOFloatSlotState In _state.GetAllSlotStates()
                If slotState Is Nothing OrElse slotState.Current Is Nothing Then
                    Continue For
                End If

                Dim record As DRAVOLIOFloatLifecycleRecord = slotState.Current
                If IsVisualLifecycleState(record.State) AndAlso HasCapability(record, DRAVOLIOFloatCapabilities.ModalBlocking) Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Opening counts as visual, so a float blocks and shows before it is fully Open.
    ''' </summary>
    Private Shared Function IsVisualLifecycleState(state As DRAVOLIOFloatLifecycleState) As Boolean
        Return state = DRAVOLIOFloatLifecycleState.Open OrElse state = DRAVOLIOFloatLifecycleState.Opening
    End Function

    ''' <summary>
    ''' Handles are equal only when both Id and Generation match, so a reused Id with a newer
    ''' generation is treated as a different float. Nothing is never equal to anything, including
    ''' Nothing.
    ''' </summary>
    Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        Return left.Id = right.Id AndAlso left.Generation = right.Generation
    End Function

    ''' <summary>
    ''' Snapshot built under SyncRoot by PrepareOutsidePointerToRecord and consumed by
    ''' ExecuteOutsidePointerWork after the lock is released.
    ''' </summary>
    Private NotInheritable Class OutsidePointerWork
        Friend Property Handle As DRAVOLIOFloatHandle
        Friend Property ShouldClose As Boolean
        Friend Property Swallow As Boolean
    End Class

End Class
End Namespace
