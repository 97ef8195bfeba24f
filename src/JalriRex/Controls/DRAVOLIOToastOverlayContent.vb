' Shows a stack of toasts as a passive overlay. The public calls (ShowToast, Dismiss, ClearAll)
' and the pointer callbacks change a shared state controller and interaction tracker under one
' lock, then ask the owning overlay service to repaint. A threading timer fires about every 16 ms
' while any toast exists. Each tick goes through the synchronization context captured at
' construction when there is one; it advances the animations, purges finished toasts, raises
' ToastClosed for them, and stops the timer and raises BecameEmpty once nothing is left. Render
' stores the arranged layouts in the interaction tracker before painting, so hit testing and hover
' use the rectangles of the last painted frame. ToastClosed, ToastActionInvoked and BecameEmpty
' are raised only after the lock is released.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports JalriRex.General
Imports JalriRex.Overlay
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Controls

    ''' <summary>
    ''' Internal passive overlay runtime used by DRAVOLIOToast.
    ''' </summary>
    ''' <remarks>
    ''' This overlay intentionally does not implement <see cref="IOverlayOutsideParticipant"/>
    ''' so it cannot be dismissed by outside-pointer policies.
    ''' </remarks>
    <DoNotMap("Internal passive overlay runtime. Instantiated by DRAVOLIOToast runtime composition only.")>
    Friend NotInheritable Class DRAVOLIOToastOverlayContent
        Implements OverlayContent, IOverlayInputPolicy, IOverlayOwnerAware, IOverlayPointerHitTest, IDisposable

        ''' <summary>
        ''' Timer period in milliseconds. It is also used as the elapsed time when the clock shows
        ''' no progress between two ticks.
        ''' </summary>
        Private Const TimerIntervalMs As Integer = 16
        ''' <summary>
        ''' Caps the animation step of one tick. After a 500 ms stall the animations advance by 60
        ''' ms, while the full 500 ms is still passed to the state controller as a separate value.
        ''' </summary>
        Private Const MaxAnimationStepMs As Double = 60.0R

        Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract =
            Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToastOverlayContent))
        Private ReadOnly _themeHost As New ThemeHost()
        Private ReadOnly _renderer As New DRAVOLIOToastRenderer()
        Private ReadOnly _state As New DRAVOLIOToastStateController()
        Private ReadOnly _interaction As New DRAVOLIOToastInteractionTracker()
        ''' <summary>
        ''' Guards _state, _interaction and _lastTickUtc. Timer ticks, UI callbacks and public calls
        ''' all touch those only while holding this lock.
        ''' </summary>
        Private ReadOnly _sync As New Object()

        ''' <summary>
        ''' Created stopped (infinite due time and period). EnsureTimerRunning and StopTimer switch
        ''' it on and off with Change.
        ''' </summary>
        Private ReadOnly _timer As Threading.Timer
        ''' <summary>
        ''' Captured on the constructing thread. When it is present, tick work is posted to it
        ''' instead of running on the timer's pool thread.
        ''' </summary>
        Private ReadOnly _uiContext As SynchronizationContext
        ''' <summary>
        ''' Assigned by the overlay service through SetOverlayOwner. While it is Nothing,
        ''' InvalidateOverlay does nothing and repaint requests are lost.
        ''' </summary>
        Private _owner As OverlayService
        ''' <summary>
        ''' Time of the previous tick. It is reset whenever the timer is started or the overlay
        ''' opens, so an idle gap is not counted as elapsed animation time.
        ''' </summary>
        Private _lastTickUtc As Date = Date.UtcNow
        Private _timerRunning As Boolean
        ''' <summary>
        ''' Holds 0 or 1 and is swapped with Interlocked, so at most one tick is pending or running.
        ''' Timer callbacks that arrive while it is 1 are dropped, not queued.
        ''' </summary>
        Private _tickInProgress As Integer
        Private _disposed As Boolean

        ''' <summary>
        ''' Internal launch event raised when an action button is clicked.
        ''' </summary>
        Public Event ToastActionInvoked As EventHandler(Of DRAVOLIOToastEventArgs)

        ''' <summary>
        ''' Internal launch event raised after a toast closes.
        ''' </summary>
        Public Event ToastClosed As EventHandler(Of DRAVOLIOToastEventArgs)

        ''' <summary>
        ''' Internal launch event raised when no toast remains after show/dismiss operations.
        ''' </summary>
        Public Event BecameEmpty As EventHandler

        ''' <summary>
        ''' Gets or sets the stack placement.
        ''' </summary>
        Public Property Placement As DRAVOLIOToastPlacement = DRAVOLIOToastPlacement.BottomRight

        ''' <summary>
        ''' Gets or sets the maximum visible toast count.
        ''' </summary>
        Public Property MaxVisible As Integer = 4

        ''' <summary>
        ''' Gets or sets the maximum queued toast count.
        ''' </summary>
        Public Property MaxQueue As Integer = 16

        ''' <summary>
        ''' Gets or sets whether queueing is enabled when visible slots are full.
        ''' </summary>
        Public Property QueueWhenFull As Boolean = True

        ''' <summary>
        ''' Gets a value indicating whether at least one toast (visible or queued) exists.
        ''' </summary>
        Public ReadOnly Property HasAnyToast As Boolean
            Get
                SyncLock _sync
                    Return _state.HasAnyToast
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Creates a new internal toast overlay runtime.
        ''' </summary>
        Public Sub New()
            ' Current is Nothing when the constructor runs off a UI thread. Ticks then run
            ' directly on the timer thread.
            _uiContext = SynchronizationContext.Current
            _timer = New Threading.Timer(AddressOf OnAnimationTick, Nothing, Timeout.Infinite, Timeout.Infinite)
        End Sub

        ''' <summary>
        ''' Enqueues or immediately displays a toast based on current visibility limits.
        ''' </summary>
        Public Function ShowToast(options As DRAVOLIOToastOptions) As Integer
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOToastOverlayContent))
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            Dim toastId As Integer
            SyncLock _sync
                ' Both limits are normalized before use, so MaxVisible 0 becomes 1 and MaxQueue -2
                ' becomes 0. The returned id is whatever the state controller assigns.
                toastId = _state.ShowToast(options, NormalizeMaxVisible(), NormalizeMaxQueue(), QueueWhenFull)
            End SyncLock

            ' Starts the timer if it was idle so the new toast animates; this also resets the tick
            ' clock.
            EnsureTimerRunning()
            InvalidateOverlay()
            Return toastId
        End Function

        ''' <summary>
        ''' Requests fade-out close for one toast id.
        ''' </summary>
        Public Sub Dismiss(toastId As Integer)
            ' Unlike ShowToast, which throws after disposal, a dismiss after disposal is silently
            ' ignored.
            If _disposed Then Return

            Dim changed As Boolean
            SyncLock _sync
                changed = _state.Dismiss(toastId, NormalizeMaxVisible())
            End SyncLock

            ' When the controller reports no change, neither the timer nor a repaint is triggered.
            If Not changed Then Return
            EnsureTimerRunning()
            InvalidateOverlay()
        End Sub

        ''' <summary>
        ''' Force-closes all visible and queued toasts immediately.
        ''' </summary>
        Public Sub ClearAll()
            If _disposed Then Return

            Dim closedIds As List(Of Integer)
            SyncLock _sync
                ' ClearAllImmediate returns the ids of the removed toasts. The tracker is reset
                ' against the resulting list so no hover or press refers to a removed toast.
                closedIds = _state.ClearAllImmediate()
                _interaction.Reset(_state.Items)
            End SyncLock

            ' The timer is stopped directly because nothing is left to animate. The events are
            ' raised after the lock is released, and BecameEmpty is raised even when the stack was
            ' already empty.
            StopTimer()
            RaiseClosedEvents(closedIds)
            InvalidateOverlay()
            RaiseEvent BecameEmpty(Me, EventArgs.Empty)
        End Sub

        Public Sub SetOverlayOwner(owner As OverlayService) Implements IOverlayOwnerAware.SetOverlayOwner
            If _disposed Then Return
            _owner = owner
        End Sub

        Public Sub OnOpen() Implements OverlayContent.OnOpen
            If _disposed Then Return
            SyncLock _sync
                ' Resets the clock so the first tick after opening measures from now rather than
                ' from the last tick before the overlay closed.
                _lastTickUtc = Date.UtcNow
            End SyncLock
            EnsureTimerRunning()
        End Sub

        Public Sub OnClose() Implements OverlayContent.OnClose
            If _disposed Then Return
            ' Closing only stops the animation and clears hover and press. The toasts stay in the
            ' state controller and resume when OnOpen restarts the timer.
            StopTimer()
            SyncLock _sync
                _interaction.Reset(_state.Items)
            End SyncLock
        End Sub

        Public Sub Render(canvas As SKCanvas, boundsPx As SKRect, dpi As Single) Implements OverlayContent.Render
            If _disposed OrElse canvas Is Nothing Then Return
            ' Surfaces 1 px or smaller in either direction are not painted.
            If boundsPx.Width <= 1 OrElse boundsPx.Height <= 1 Then Return

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            ' Resolves the theme for the snapped DPI. If no context is available, this frame is
            ' skipped entirely.
            _themeHost.Ensure(safeDpi)
            Dim ctx = _themeHost.TryGetContext()
            If ctx Is Nothing Then Return

            SyncLock _sync
                If _state.Items.Count = 0 Then Return
                ' Arrange and paint share one lock so the item list cannot change between layout
                ' and drawing. The same layouts go to the tracker, so later hit tests match what
                ' was just drawn.
                Dim layouts As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo) = _renderer.Arrange(ctx, boundsPx, _state.Items, Placement)
                _interaction.UpdateLayouts(_state.Items, layouts)
                _renderer.Render(canvas, ctx, _state.Items, layouts)
            End SyncLock
        End Sub

        Public Function HitTest(pointPx As SKPoint) As Boolean Implements IOverlayPointerHitTest.HitTest
            If _disposed Then Return False
            SyncLock _sync
                If _state.Items.Count = 0 Then Return False
                ' Answers from the layouts stored by the last Render. With no items, nothing is
                ' hit.
                Return _interaction.HitTest(pointPx)
            End SyncLock
        End Function

        Public Sub MouseMove(pointPx As SKPoint) Implements OverlayContent.MouseMove
            If _disposed Then Return

            Dim changed As Boolean
            SyncLock _sync
                ' UpdateHover reports whether the hover target changed, and a repaint is requested
                ' only in that case.
                changed = _interaction.UpdateHover(_state.Items, pointPx)
            End SyncLock

            If changed Then InvalidateOverlay()
        End Sub

        Public Function MouseDown(pointPx As SKPoint, button As MouseButtons) As Boolean Implements OverlayContent.MouseDown
            If _disposed Then Return False
            ' Only the left button starts a press. The return value says whether the tracker
            ' recorded a press change.
            If button <> MouseButtons.Left Then Return False

            Dim changed As Boolean
            SyncLock _sync
                changed = _interaction.BeginPress(_state.Items, pointPx)
            End SyncLock

            If changed Then InvalidateOverlay()
            Return changed
        End Function

        Public Sub MouseUp(pointPx As SKPoint, button As MouseButtons) Implements OverlayContent.MouseUp
            If _disposed Then Return
            If button <> MouseButtons.Left Then Return

            Dim shouldInvalidate As Boolean
            Dim actionItem As DRAVOLIOToastItem = Nothing
            Dim actionPart As DRAVOLIOToastHitPart = DRAVOLIOToastHitPart.None

            SyncLock _sync
                Dim pressedHit As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty
                Dim releasedHit As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty
                ' A click takes effect only when press and release land on the same toast and the
                ' same part. For example, a press on toast 3's close button released over toast
                ' 3's body has differing parts, so nothing closes and only the pressed look is
                ' repainted away.
                If Not _interaction.EndPress(_state.Items, pointPx, pressedHit, releasedHit) Then
                    shouldInvalidate = True
                ElseIf releasedHit.IsEmpty OrElse releasedHit.ToastId <> pressedHit.ToastId OrElse releasedHit.Part <> pressedHit.Part Then
                    shouldInvalidate = True
                Else
                    Dim item = _state.FindItem(pressedHit.ToastId)
                    If item Is Nothing Then
                        shouldInvalidate = True
                    Else
                        ' Only CloseButton and ActionButton act. A matching press and release on
                        ' any other part leaves shouldInvalidate False and does nothing further.
                        Select Case pressedHit.Part
                            Case DRAVOLIOToastHitPart.CloseButton
                                _state.StartClosing(item)
                                shouldInvalidate = True
                            Case DRAVOLIOToastHitPart.ActionButton
                                actionItem = item
                                actionPart = pressedHit.Part
                                ' Invoking the action also starts the toast's closing animation,
                                ' the same as the close button.
                                _state.StartClosing(item)
                                shouldInvalidate = True
                        End Select
                    End If
                End If
            End SyncLock

            ' The callback and the event run after the lock is released. An exception from the
            ' callback is swallowed so ToastActionInvoked is still raised.
            If actionItem IsNot Nothing AndAlso actionPart = DRAVOLIOToastHitPart.ActionButton Then
                Try
                    actionItem.ActionCallback?.Invoke()
                Catch
                End Try
                RaiseEvent ToastActionInvoked(Me, New DRAVOLIOToastEventArgs(actionItem.Id))
            End If

            If shouldInvalidate Then
                ' Restarts the timer so a closing animation started above progresses even if the
                ' timer had been idle.
                EnsureTimerRunning()
                InvalidateOverlay()
            End If
        End Sub

        ''' <summary>
        ''' Wheel input is ignored.
        ''' </summary>
        Public Sub MouseWheel(delta As Integer) Implements OverlayContent.MouseWheel
            ' Toast stack does not consume wheel by default.
        End Sub

        Public Sub MouseLeave() Implements OverlayContent.MouseLeave
            If _disposed Then Return
            SyncLock _sync
                ' Leaving the surface clears both hover and press, and a repaint is requested
                ' every time.
                _interaction.ClearHover(_state.Items)
                _interaction.ClearPressed(_state.Items)
            End SyncLock
            InvalidateOverlay()
        End Sub

        Public Sub CancelInteraction() Implements OverlayContent.CancelInteraction
            If _disposed Then Return
            SyncLock _sync
                _interaction.ClearPressed(_state.Items)
                _interaction.ClearHover(_state.Items)
            End SyncLock
            InvalidateOverlay()
        End Sub

        ''' <summary>
        ''' Gets the overlay coexistence kind.
        ''' </summary>
        Public ReadOnly Property Kind As OverlayKind Implements IOverlayInputPolicy.Kind
            Get
                ' The input policy below describes a passive overlay. It does not block input
                ' behind it, takes no keyboard input and is never dismissed by outside pointers,
                ' but it accepts pointer input and asks for a precise hit test.
                Return OverlayKind.Passive
            End Get
        End Property

        ''' <summary>
        ''' Gets whether this overlay blocks input behind it.
        ''' </summary>
        Public ReadOnly Property BlocksInputBehind As Boolean Implements IOverlayInputPolicy.BlocksInputBehind
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets whether this overlay accepts pointer input.
        ''' </summary>
        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IOverlayInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Gets whether this overlay accepts keyboard input.
        ''' </summary>
        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IOverlayInputPolicy.AcceptsKeyboardInput
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets whether outside pointer should dismiss this overlay.
        ''' </summary>
        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IOverlayInputPolicy.CloseOnOutsidePointer
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets whether outside pointer press should be swallowed before forwarding.
        ''' </summary>
        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IOverlayInputPolicy.SwallowOutsidePointer
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets whether runtime should capture mouse while outside interactions occur.
        ''' </summary>
        Public ReadOnly Property WantsPointerCaptureOutside As Boolean Implements IOverlayInputPolicy.WantsPointerCaptureOutside
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets whether runtime should perform precise pointer hit-test first.
        ''' </summary>
        Public ReadOnly Property RequiresPreciseHitTest As Boolean Implements IOverlayInputPolicy.RequiresPreciseHitTest
            Get
                Return True
            End Get
        End Property

        Private Sub OnAnimationTick(stateObj As Object)
            If _disposed Then Return
            ' Exchange returns the previous value. A nonzero value means an earlier tick is still
            ' pending, so this one is dropped.
            If Interlocked.Exchange(_tickInProgress, 1) <> 0 Then Return

            If _uiContext IsNot Nothing Then
                Try
                    ' The flag stays 1 until the posted callback finishes. If Post throws, the
                    ' flag is cleared here so later ticks are not blocked forever.
                    _uiContext.Post(AddressOf OnAnimationTickPosted, Nothing)
                Catch
                    Interlocked.Exchange(_tickInProgress, 0)
                End Try
                Return
            End If

            Try
                ' With no captured context, the tick runs on the timer thread itself, and the flag
                ' is cleared in Finally even if the tick throws.
                ProcessAnimationTick()
            Finally
                Interlocked.Exchange(_tickInProgress, 0)
            End Try
        End Sub

        Private Sub OnAnimationTickPosted(stateObj As Object)
            Try
                ProcessAnimationTick()
            Finally
                Interlocked.Exchange(_tickInProgress, 0)
            End Try
        End Sub

        Private Sub ProcessAnimationTick()
            If _disposed Then Return

            ' TickCore does all state work under the lock. Events, timer control and invalidation
            ' happen here, after the lock is released.
            Dim result = TickCore()
            If result.ClosedIds IsNot Nothing AndAlso result.ClosedIds.Count > 0 Then
                RaiseClosedEvents(result.ClosedIds)
            End If

            If result.BecameEmpty Then
                ' The timer is stopped first and the stack checked again, because a ShowToast call
                ' between TickCore and here may have added a toast.
                StopTimer()
                ' A toast shown since the tick keeps the content: the timer restarts instead.
                If HasAnyToast Then
                    EnsureTimerRunning()
                Else
                    RaiseEvent BecameEmpty(Me, EventArgs.Empty)
                End If
            End If

            ' A repaint is also needed when the stack empties, so the last toast's pixels are
            ' cleared.
            If result.Changed OrElse result.BecameEmpty Then
                InvalidateOverlay()
            End If
        End Sub

        Private Function TickCore() As TickResult
            ' After disposal this returns the default result: both flags False and ClosedIds
            ' Nothing, which the Nothing check in ProcessAnimationTick tolerates.
            If _disposed Then Return Nothing

            Dim result As TickResult

            SyncLock _sync
                If Not _state.HasAnyToast Then
                    ' There is nothing to animate, so the result is reported as empty and the
                    ' caller stops the timer.
                    result.BecameEmpty = True
                    Return result
                End If

                Dim nowUtc As Date = Date.UtcNow
                Dim deltaMs As Double = (nowUtc - _lastTickUtc).TotalMilliseconds
                _lastTickUtc = nowUtc
                ' When the clock did not advance, or went backwards, one nominal interval of 16 ms
                ' is assumed.
                If deltaMs <= 0 Then deltaMs = TimerIntervalMs
                Dim stepMs As Double = deltaMs
                ' Example: with 200 ms since the last tick, stepMs is 60 and deltaMs is 200, and
                ' both go to Tick together with the tracker's pressed toast id.
                If stepMs > MaxAnimationStepMs Then stepMs = MaxAnimationStepMs

                result.Changed = _state.Tick(stepMs, deltaMs, _interaction.PressedToastId, NormalizeMaxVisible())

                ' PurgeClosed removes finished toasts and returns their ids. The tracker is
                ' resynced on both branches so it drops hover or press for removed items.
                result.ClosedIds = _state.PurgeClosed(NormalizeMaxVisible())
                If result.ClosedIds.Count > 0 Then
                    _interaction.SyncAgainstItems(_state.Items)
                    result.Changed = True
                Else
                    _interaction.SyncAgainstItems(_state.Items)
                End If

                ' When the stack empties on this tick, Changed is forced so the final blank frame
                ' is painted.
                If Not _state.HasAnyToast Then
                    result.BecameEmpty = True
                    result.Changed = True
                End If
            End SyncLock

            Return result
        End Function

        Private Sub RaiseClosedEvents(closedIds As List(Of Integer))
            ' One ToastClosed is raised per id, in list order.
            If closedIds Is Nothing OrElse closedIds.Count = 0 Then Return
            For Each id In closedIds
                RaiseEvent ToastClosed(Me, New DRAVOLIOToastEventArgs(id))
            Next
        End Sub

        Private Sub EnsureTimerRunning()
            If _disposed Then Return

            Dim hasToast As Boolean
            SyncLock _sync
                hasToast = _state.HasAnyToast
                ' The clock is reset on every call while toasts exist, even when the timer is
                ' already running.
                If hasToast Then _lastTickUtc = Date.UtcNow
            End SyncLock

            If Not hasToast Then
                StopTimer()
                Return
            End If

            ' The flag avoids redundant Change calls. It is set before Change and rolled back if
            ' Change throws, so a later call can retry.
            If _timerRunning Then Return
            _timerRunning = True
            Try
                _timer.Change(TimerIntervalMs, TimerIntervalMs)
            Catch
                _timerRunning = False
            End Try
        End Sub

        Private Sub StopTimer()
            _timerRunning = False
            Try
                ' Exceptions from Change are ignored, for example after the timer has been
                ' disposed.
                _timer.Change(Timeout.Infinite, Timeout.Infinite)
            Catch
            End Try
        End Sub

        Private Sub InvalidateOverlay()
            Try
                ' Failures in the owner's invalidation are swallowed so they do not propagate into
                ' input handlers or timer ticks.
                _owner?.Invalidate()
            Catch
            End Try
        End Sub

        Private Function NormalizeMaxVisible() As Integer
            ' MaxVisible 0 or negative becomes 1, so at least one toast can be visible.
            Return If(MaxVisible <= 0, 1, MaxVisible)
        End Function

        Private Function NormalizeMaxQueue() As Integer
            ' A negative MaxQueue becomes 0; positive values pass through unchanged.
            Return If(MaxQueue < 0, 0, MaxQueue)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set first so callbacks and ticks that run after this point return early.
            _disposed = True

            ' The timer is stopped and disposed first so no further ticks are scheduled. The
            ' renderer and theme host are released next, and failures in either are ignored.
            StopTimer()
            Try
                _timer.Dispose()
            Catch
            End Try

            Try
                _renderer.Dispose()
            Catch
            End Try
            Try
                _themeHost.Dispose()
            Catch
            End Try

            ' State is cleared under the lock, and no ToastClosed or BecameEmpty events are raised
            ' for toasts dropped by disposal.
            SyncLock _sync
                _interaction.Reset(_state.Items)
                _state.Clear()
            End SyncLock

            _owner = Nothing
        End Sub

        ''' <summary>
        ''' Carries a tick's outcome out of the lock. Changed triggers a repaint, BecameEmpty stops
        ''' the timer or raises the event, and ClosedIds yields one ToastClosed each.
        ''' </summary>
        Private Structure TickResult
            Public Changed As Boolean
            Public BecameEmpty As Boolean
            Public ClosedIds As List(Of Integer)
        End Structure

    End Class

End Namespace
