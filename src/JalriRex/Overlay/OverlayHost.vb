' Hosts at most one primary overlay and one child popup above a WinForms control, drawing them on
' a Skia canvas and routing pointer, keyboard and text input to them. Each public input entry
' point offers the event to the child popup first and reaches the primary only when the child does
' not claim it, then reports whether the event was consumed. Opening and animated closing are
' driven by timestamps kept per slot and advanced only inside Render, which keeps requesting
' repaints until a transition ends and then unfreezes input or closes the layer. Dispatch and
' render depth counters let OverlaySystemConstitution refuse to open or replace overlays while
' either is in progress.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.General

Namespace JalriRex.Overlay

    Friend NotInheritable Class OverlayHost
        Implements IDisposable

        ''' <summary>
        ''' None means the slot is settled at full opacity and scale; Opening and Closing mean
        ''' RenderSlot evaluates a transition measured from AnimStartStamp.
        ''' </summary>
        Private Enum AnimMode
            None
            Opening
            Closing
        End Enum

        ''' <summary>
        ''' Scale factor handed to the transition evaluator and to content rendering; Render passes
        ''' it through PixelSnap.SafeDpi each frame before use.
        ''' </summary>
        Public Property Dpi As Single = 1.0F

        ''' <summary>
        ''' Interaction state kept beside a layer. LastMoveInside records whether the last routed
        ''' move hit the overlay, PointerCapturedByOverlay stays true from an accepted press until
        ''' its release, and InputFrozen makes input handlers claim events without reaching content
        ''' while a transition runs.
        ''' </summary>
        Private NotInheritable Class OverlaySlot
            Public Property Layer As OverlayLayer
            Public Property Anim As AnimMode = AnimMode.None
            Public Property AnimStartStamp As Long
            Public Property InputFrozen As Boolean
            Public Property LastMoveInside As Boolean
            Public Property PointerCapturedByOverlay As Boolean
        End Class

        Private ReadOnly _hostControl As Control

        ''' <summary>
        ''' The child popup is only opened while the primary is alive, and input reaches it before
        ''' the primary.
        ''' </summary>
        Private _primary As OverlaySlot
        Private _childPopup As OverlaySlot

        ''' <summary>
        ''' Depths rather than flags, so nested dispatch or render calls keep the lock until the
        ''' outermost call exits.
        ''' </summary>
        Private _dispatchDepth As Integer
        Private _renderDepth As Integer
        Private _disposed As Boolean
        ''' <summary>
        ''' Shared by both slots; RenderSlot rewrites its alpha before each SaveLayer, so the white
        ''' color only carries the fade opacity into the layer.
        ''' </summary>
        Private ReadOnly _layerPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Color = SKColors.White
        }

        Public Sub New(hostControl As Control)
            If hostControl Is Nothing Then
                Throw New ArgumentNullException(NameOf(hostControl))
            End If
            _hostControl = hostControl
        End Sub

        ''' <summary>
        ''' 当前是否处于路由锁定中，实时主动路由不得在此窗口发起重入式 Overlay 开关。
        ''' </summary>
        Friend ReadOnly Property IsDispatching As Boolean
            Get
                Return _dispatchDepth > 0
            End Get
        End Property

        ''' <summary>
        ''' 当前是否处于渲染中，不允许渲染周期内开关 Overlay。
        ''' </summary>
        Friend ReadOnly Property IsRendering As Boolean
            Get
                Return _renderDepth > 0
            End Get
        End Property

        Public ReadOnly Property HasInteractiveOverlay As Boolean
            Get
                ' Stays true during a closing animation, because the layer is not closed until
                ' RenderSlot finishes the transition; presses, keys and text reaching a frozen
                ' closing slot are reported as handled without reaching content.
                Return Not _disposed AndAlso (IsSlotAlive(_primary) OrElse IsSlotAlive(_childPopup))
            End Get
        End Property

        Public ReadOnly Property HasBlockingOverlay As Boolean
            Get
                Return IsSlotAlive(_primary) AndAlso _primary.Layer.Policy.Kind = OverlayKind.Blocking
            End Get
        End Property

        Public ReadOnly Property HasChildPopupOverlay As Boolean
            Get
                Return IsSlotAlive(_childPopup)
            End Get
        End Property

        ''' <summary>
        ''' A slot is live only while it holds a layer that has not been closed; slots detached by
        ''' CloseSlotImmediate fail the second test.
        ''' </summary>
        Private Shared Function IsSlotAlive(slot As OverlaySlot) As Boolean
            Return slot IsNot Nothing AndAlso slot.Layer IsNot Nothing AndAlso Not slot.Layer.IsClosed
        End Function

        ''' <summary>
        ''' Compares by reference, so one content object cannot be mounted in both slots, even under
        ''' two different layers; Show and ShowChildPopup assert on this.
        ''' </summary>
        Friend Function ContainsContent(content As OverlayContent) As Boolean
            If content Is Nothing Then
                Return False
            End If

            Return (IsSlotAlive(_primary) AndAlso ReferenceEquals(_primary.Layer.Content, content)) OrElse
                   (IsSlotAlive(_childPopup) AndAlso ReferenceEquals(_childPopup.Layer.Content, content))
        End Function

        ''' <summary>
        ''' Only opening paths call this check; closing paths do not, so content may close itself
        ''' from inside an input handler.
        ''' </summary>
        Private Sub AssertCanOpenOrReplace(callerName As String)
            OverlaySystemConstitution.AssertCanOpenOverlay(IsDispatching, IsRendering, callerName)
        End Sub

        Private Sub EnterDispatch()
            _dispatchDepth += 1
        End Sub

        ''' <summary>
        ''' Clamped at zero so an unbalanced exit cannot push the depth negative and leave
        ''' IsDispatching false under a later enter.
        ''' </summary>
        Private Sub ExitDispatch()
            If _dispatchDepth > 0 Then
                _dispatchDepth -= 1
            End If
        End Sub

        Private Sub EnterRender()
            _renderDepth += 1
        End Sub

        ''' <summary>
        ''' Clamped at zero for the same reason as ExitDispatch.
        ''' </summary>
        Private Sub ExitRender()
            If _renderDepth > 0 Then
                _renderDepth -= 1
            End If
        End Sub

        ''' <summary>
        ''' Replaces any current overlays with a new primary layer. All assertions run before
        ''' anything is torn down, so a rejected layer leaves the existing overlays untouched.
        ''' </summary>
        Public Sub Show(layer As OverlayLayer)
            If _disposed Then Exit Sub
            If layer Is Nothing Then Throw New ArgumentNullException(NameOf(layer))

            AssertCanOpenOrReplace("OverlayHost.Show")
            ' The layer must be neither opened nor closed yet, and its content must not already be
            ' mounted in either slot.
            OverlaySystemConstitution.AssertLayerCanBeMounted(layer.IsOpened, layer.IsClosed, "OverlayHost.Show")
            OverlaySystemConstitution.AssertContentNotMounted(ContainsContent(layer.Content), "OverlayHost.Show")
            OverlaySystemConstitution.AssertPrimaryInteractiveKind(layer.Policy.Kind, "OverlayHost.Show")

            ' The existing child popup and primary are closed without animation, so a child popup
            ' never outlives the primary it was opened over.
            CloseOverlayImmediate()

            ' The slot is assigned before NotifyOpened, so any host query made during that
            ' notification already reports the new layer as mounted.
            _primary = CreateOpeningSlot(layer)
            _primary.Layer.NotifyOpened()
            SafeInvalidate()
        End Sub

        Public Sub ShowChildPopup(layer As OverlayLayer)
            If _disposed Then Exit Sub
            If layer Is Nothing Then Throw New ArgumentNullException(NameOf(layer))

            AssertCanOpenOrReplace("OverlayHost.ShowChildPopup")
            OverlaySystemConstitution.AssertLayerCanBeMounted(layer.IsOpened, layer.IsClosed, "OverlayHost.ShowChildPopup")
            OverlaySystemConstitution.AssertContentNotMounted(ContainsContent(layer.Content), "OverlayHost.ShowChildPopup")

            ' Checked after the generic assertions; with no live primary the call throws rather
            ' than mounting the popup.
            If Not IsSlotAlive(_primary) Then
                Throw New InvalidOperationException("ChildPopupOverlay requires an active primary interactive overlay.")
            End If
            OverlaySystemConstitution.AssertChildPopupKind(layer.Policy.Kind, "OverlayHost.ShowChildPopup")

            ' Only the previous child popup is replaced; the primary keeps its animation and
            ' capture state.
            CloseChildPopupImmediate()

            _childPopup = CreateOpeningSlot(layer)
            _childPopup.Layer.NotifyOpened()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' New slots start frozen in Opening; RenderSlot unfreezes them once the open transition
        ''' reaches its end, so input cannot reach content that is still animating in.
        ''' </summary>
        Private Shared Function CreateOpeningSlot(layer As OverlayLayer) As OverlaySlot
            Return New OverlaySlot() With {
                .Layer = layer,
                .Anim = AnimMode.Opening,
                .AnimStartStamp = System.Diagnostics.Stopwatch.GetTimestamp(),
                .InputFrozen = True,
                .LastMoveInside = False,
                .PointerCapturedByOverlay = False
            }
        End Function

        ''' <summary>
        ''' Bounds stored on the layer serve both hit testing and the scale pivot in RenderSlot; the
        ''' call is ignored when no primary is live.
        ''' </summary>
        Public Sub SetBounds(bounds As SKRect)
            If _disposed Then Exit Sub
            If Not IsSlotAlive(_primary) Then Exit Sub

            _primary.Layer.SetBounds(bounds)
            SafeInvalidate()
        End Sub

        Public Sub SetChildPopupBounds(bounds As SKRect)
            If _disposed Then Exit Sub
            If Not IsSlotAlive(_childPopup) Then Exit Sub

            _childPopup.Layer.SetBounds(bounds)
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Starts an animated close of both slots, child first; the layers stay mounted until
        ''' RenderSlot sees the close transition complete. Returns False only when disposed or
        ''' nothing is live.
        ''' </summary>
        Public Function CloseOverlay() As Boolean
            If _disposed Then Return False
            If Not HasInteractiveOverlay Then Return False

            If IsSlotAlive(_childPopup) Then
                BeginClosing(_childPopup)
            End If

            If IsSlotAlive(_primary) Then
                BeginClosing(_primary)
            End If

            SafeInvalidate()
            Return True
        End Function

        Public Function CloseChildPopup() As Boolean
            If _disposed Then Return False
            If Not IsSlotAlive(_childPopup) Then Return False

            BeginClosing(_childPopup)
            SafeInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' A slot already closing returns early, so a repeated close request does not restart the
        ''' closing timer. Hover and capture are dropped and content is told to cancel before the
        ''' transition starts.
        ''' </summary>
        Private Shared Sub BeginClosing(slot As OverlaySlot)
            If slot Is Nothing OrElse slot.Layer Is Nothing OrElse slot.Anim = AnimMode.Closing Then Exit Sub

            slot.InputFrozen = True
            slot.LastMoveInside = False
            slot.PointerCapturedByOverlay = False
            SafeCancelCurrentInteraction(slot)

            slot.Anim = AnimMode.Closing
            slot.AnimStartStamp = System.Diagnostics.Stopwatch.GetTimestamp()
        End Sub

        '' 立即关闭接口，仅供宿主生命周期和非动画清理调用，不会执行过渡动画
        Friend Sub CloseOverlayImmediate()
            ' Child first, so the popup is torn down before the primary it sits over.
            CloseChildPopupImmediate()
            ClosePrimaryImmediate()
        End Sub

        '' 立即关闭接口，仅供宿主生命周期和非动画清理调用，不会执行过渡动画
        Friend Sub CloseChildPopupImmediate()
            ' The field is cleared before closing, so any call back into the host from CloseLayer
            ' already finds this slot empty and cannot close it twice.
            Dim slot = _childPopup
            _childPopup = Nothing
            CloseSlotImmediate(slot)
        End Sub

        Private Sub ClosePrimaryImmediate()
            Dim slot = _primary
            _primary = Nothing
            CloseSlotImmediate(slot)
        End Sub

        ''' <summary>
        ''' Detaching the layer first makes IsSlotAlive false even for code still holding this slot
        ''' object, and the flags are reset so the object carries no capture state.
        ''' </summary>
        Private Shared Sub CloseSlotImmediate(slot As OverlaySlot)
            If slot Is Nothing OrElse slot.Layer Is Nothing Then Exit Sub

            Dim layer = slot.Layer
            slot.Layer = Nothing
            slot.Anim = AnimMode.None
            slot.AnimStartStamp = 0
            slot.InputFrozen = False
            slot.LastMoveInside = False
            slot.PointerCapturedByOverlay = False
            layer.CloseLayer()
        End Sub

        Public Sub Render(canvas As SKCanvas)
            If _disposed OrElse canvas Is Nothing Then Exit Sub

            ' Sanitized once per frame so both slots and their transitions use the same value.
            Dim dpiNow = PixelSnap.SafeDpi(Dpi)
            EnterRender()
            Try
                ' Primary draws first and the child popup on top. The lambdas let RenderSlot clear
                ' the right field when a close transition ends; if the primary closes here, a
                ' child popup still renders this frame.
                RenderSlot(canvas, _primary, dpiNow, Sub()
                                                        ClosePrimaryImmediate()
                                                    End Sub)
                RenderSlot(canvas, _childPopup, dpiNow, Sub()
                                                    CloseChildPopupImmediate()
                                                End Sub)
            Finally
                ExitRender()
            End Try
        End Sub

        Private Sub RenderSlot(canvas As SKCanvas,
                 slot As OverlaySlot,
                 dpiNow As Single,
                 closeImmediate As Action)

            If Not IsSlotAlive(slot) Then Exit Sub

            Dim st As OverlayTransitionAnimator.TransformState

            If slot.Anim <> AnimMode.None Then
                ' Elapsed time comes from Stopwatch ticks: with a frequency of 10,000,000 and
                ' 1,500,000 ticks since AnimStartStamp, elapsedMs is 150, and against a 300 ms
                ' open duration t is 0.5.
                Dim elapsedMs As Double =
                    (System.Diagnostics.Stopwatch.GetTimestamp() - slot.AnimStartStamp) * 1000.0 / System.Diagnostics.Stopwatch.Frequency
                ' A layer without its own Transition falls back to the default options.
                Dim transitionNow = If(slot.Layer.Transition, OverlayTransitionOptions.DefaultValue)

                If slot.Anim = AnimMode.Opening Then
                    ' Durations below 1 are raised to 1 ms, so a zero duration completes on the
                    ' next frame instead of dividing by zero; t is capped at 1 so late frames
                    ' evaluate the final state.
                    Dim openDur = Math.Max(1, transitionNow.OpenDurationMs)
                    Dim tOpen = CSng(Math.Min(1.0, elapsedMs / openDur))
                    st = OverlayTransitionAnimator.EvaluateOpening(transitionNow, tOpen, dpiNow)
                    ' Reaching the end of the open transition is what releases input; until then
                    ' every frame keeps the slot frozen and requests another repaint, which is how
                    ' the animation advances.
                    If tOpen >= 1.0F Then
                        slot.Anim = AnimMode.None
                        slot.InputFrozen = False
                    Else
                        slot.InputFrozen = True
                        SafeInvalidate()
                    End If
                Else
                    Dim closeDur = Math.Max(1, transitionNow.CloseDurationMs)
                    Dim tClose = CSng(Math.Min(1.0, elapsedMs / closeDur))
                    st = OverlayTransitionAnimator.EvaluateClosing(transitionNow, tClose, dpiNow)
                    ' At the end of the close transition the layer is closed through the slot's
                    ' own callback and nothing is drawn this frame; the repaint lets the area
                    ' behind it redraw.
                    If tClose >= 1.0F Then
                        closeImmediate()
                        SafeInvalidate()
                        Exit Sub
                    Else
                        slot.InputFrozen = True
                        SafeInvalidate()
                    End If
                End If
            Else
                ' A settled slot is drawn at identity transform and full opacity, with input
                ' unfrozen.
                slot.InputFrozen = False
                st = New OverlayTransitionAnimator.TransformState() With {
                    .Alpha = 1.0F,
                    .Scale = 1.0F,
                    .TranslateX = 0.0F,
                    .TranslateY = 0.0F
                }
            End If

            Dim overlayBounds = slot.Layer.Bounds
            Dim cx As Single = overlayBounds.MidX
            Dim cy As Single = overlayBounds.MidY

            ' Alpha is scaled to a byte and clamped: 0.5 gives 127.5, which Math.Round takes to
            ' 128 by rounding half to even, and an overshoot of 1.2 gives 306, clamped to 255.
            Dim a As Byte = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(st.Alpha * 255.0F)))))
            _layerPaint.Color = New SKColor(255, 255, 255, a)
            Dim saveCount As Integer = canvas.Save()
            ' Translate, scale, translate back scales about the overlay's center, and the
            ' transition offsets shift that pivot; with center (100, 50), zero offsets and scale
            ' 0.9, the point (100, 50) stays fixed.
            canvas.Translate(cx + st.TranslateX, cy + st.TranslateY)
            canvas.Scale(st.Scale)
            canvas.Translate(-cx, -cy)
            ' SaveLayer composites all content through the paint's alpha, so overlapping draws
            ' fade as one image rather than each separately.
            canvas.SaveLayer(_layerPaint)

            ' Exceptions from content rendering are swallowed, so one failing overlay does not
            ' abort the frame or skip the restores below.
            Try
                slot.Layer.Content.Render(canvas, overlayBounds, dpiNow)
            Catch ex As Exception
            End Try

            ' Restore pops the SaveLayer, then RestoreToCount returns to the state before the
            ' transform.
            canvas.Restore()
            canvas.RestoreToCount(saveCount)
        End Sub

        ''' <summary>
        ''' Moves go to the child popup first; the primary is skipped while the child holds capture
        ''' or hover or wants outside capture, so the popup keeps the pointer.
        ''' </summary>
        Public Sub MouseMove(ptPx As SKPoint)
            If _disposed Then Exit Sub

            EnterDispatch()
            Try
                If IsSlotAlive(_childPopup) Then
                    RouteMouseMoveToSlot(_childPopup, ptPx)

                    ' Rechecked because content handling the move may have closed the popup
                    ' immediately.
                    If IsSlotAlive(_childPopup) Then
                        If _childPopup.PointerCapturedByOverlay OrElse
                           _childPopup.LastMoveInside OrElse
                           _childPopup.Layer.Policy.WantsPointerCaptureOutside Then
                            SafeInvalidate()
                            Exit Sub
                        End If
                    End If
                End If

                If IsSlotAlive(_primary) Then
                    RouteMouseMoveToSlot(_primary, ptPx)
                End If

                SafeInvalidate()
            Finally
                ExitDispatch()
            End Try
        End Sub

        Private Shared Sub RouteMouseMoveToSlot(slot As OverlaySlot,
                                                ptPx As SKPoint)
            If Not CanProcessPointerInput(slot) Then
                Exit Sub
            End If

            Dim inside = IsPointerInsideOverlay(slot, ptPx)
            Dim policy = slot.Layer.Policy

            ' A move that leaves the overlay without capture or outside-capture produces one
            ' MouseLeave and no MouseMove; moves inside are forwarded and mark hover; outside
            ' moves are forwarded only under capture or an outside-capture policy.
            If slot.LastMoveInside AndAlso
               Not inside AndAlso
               Not slot.PointerCapturedByOverlay AndAlso
               Not policy.WantsPointerCaptureOutside Then
                slot.LastMoveInside = False
                SafeMouseLeave(slot)
                Exit Sub
            End If

            If inside Then
                slot.LastMoveInside = True
                SafeMouseMove(slot, ptPx)
                Exit Sub
            End If

            ' Forwarding with LastMoveInside False lets a drag that began inside keep tracking
            ' past the bounds without counting as hover.
            If policy.WantsPointerCaptureOutside OrElse
               slot.PointerCapturedByOverlay Then
                slot.LastMoveInside = False
                SafeMouseMove(slot, ptPx)
            End If
        End Sub

        ''' <summary>
        ''' Returns True when an overlay consumed the press. The primary is tried only when the
        ''' child returns False, such as for an outside press the child neither swallows nor blocks,
        ''' or an inside press it neither accepts nor blocks.
        ''' </summary>
        Public Function MouseDown(ptPx As SKPoint,
                                  button As Windows.Forms.MouseButtons) As Boolean
            If Not HasInteractiveOverlay Then
                Return False
            End If

            EnterDispatch()
            Try
                If IsSlotAlive(_childPopup) AndAlso
                   MouseDownSlot(_childPopup, ptPx, button, True) Then
                    Return True
                End If

                If IsSlotAlive(_primary) Then
                    Return MouseDownSlot(_primary, ptPx, button, False)
                End If

                Return False
            Finally
                ExitDispatch()
            End Try
        End Function

        ''' <summary>
        ''' Skips hit testing and applies each slot's outside-pointer policy directly, child first,
        ''' with the same fall-through to the primary as MouseDown.
        ''' </summary>
        Public Function PointerDownOutside(ptPx As SKPoint,
                                           button As Windows.Forms.MouseButtons) As Boolean
            If Not HasInteractiveOverlay Then
                Return False
            End If

            EnterDispatch()
            Try
                If IsSlotAlive(_childPopup) AndAlso
                   HandleOutsidePointerDown(_childPopup,
                                            ptPx,
                                            button,
                                            True) Then
                    Return True
                End If

                If IsSlotAlive(_primary) Then
                    Return HandleOutsidePointerDown(_primary,
                                                    ptPx,
                                                    button,
                                                    False)
                End If

                Return False
            Finally
                ExitDispatch()
            End Try
        End Function

        Private Function MouseDownSlot(slot As OverlaySlot,
                                       ptPx As SKPoint,
                                       button As Windows.Forms.MouseButtons,
                                       isChildPopup As Boolean) As Boolean
            If Not IsSlotAlive(slot) Then
                Return False
            End If

            ' A frozen slot reports the press as handled, so nothing behind an animating overlay
            ' receives it.
            If slot.InputFrozen Then
                Return True
            End If

            Dim policy = slot.Layer.Policy

            If Not IsPointerInsideOverlay(slot, ptPx) Then
                Return HandleOutsidePointerDown(slot,
                                                ptPx,
                                                button,
                                                isChildPopup)
            End If

            ' An inside press on content that takes no pointer input is consumed only when the
            ' policy blocks input behind.
            If Not policy.AcceptsPointerInput Then
                Return policy.BlocksInputBehind
            End If

            ' Capture is set before content sees the press, so the matching MouseUp is delivered
            ' even when released outside; the content's return value is ignored and the press
            ' counts as handled.
            slot.PointerCapturedByOverlay = True
            SafeMouseDown(slot, ptPx, button)
            SafeInvalidate()
            Return True
        End Function

        Private Function HandleOutsidePointerDown(slot As OverlaySlot,
                                                  ptPx As SKPoint,
                                                  button As Windows.Forms.MouseButtons,
                                                  isChildPopup As Boolean) As Boolean
            If Not IsSlotAlive(slot) Then
                Return False
            End If

            If slot.InputFrozen Then
                Return True
            End If

            Dim policy = slot.Layer.Policy

            ' Content is told about the outside press before any close begins, and only when the
            ' policy acts on outside presses.
            If policy.CloseOnOutsidePointer OrElse
               policy.SwallowOutsidePointer OrElse
               policy.WantsPointerCaptureOutside Then
                NotifyOutsidePointerDown(slot, ptPx, button)
            End If

            ' Closing here is animated and permitted during dispatch, because only opening is
            ' guarded. A popup with CloseOnOutsidePointer and neither swallow nor block returns
            ' False, so the same press then reaches the primary or the host.
            If policy.CloseOnOutsidePointer Then
                If isChildPopup Then
                    CloseChildPopup()
                Else
                    CloseOverlay()
                End If

                Return policy.SwallowOutsidePointer OrElse
                       policy.BlocksInputBehind
            End If

            ' Outside capture forwards the press as if it were inside and takes capture, so the
            ' release is routed back to this slot.
            If policy.WantsPointerCaptureOutside AndAlso
               policy.AcceptsPointerInput Then
                slot.PointerCapturedByOverlay = True
                SafeMouseDown(slot, ptPx, button)
                SafeInvalidate()
                Return True
            End If

            If policy.SwallowOutsidePointer Then
                Return True
            End If

            Return policy.BlocksInputBehind
        End Function

        ''' <summary>
        ''' The primary sees the release only when the child popup did not take it.
        ''' </summary>
        Public Sub MouseUp(ptPx As SKPoint,
                           button As Windows.Forms.MouseButtons)
            If Not HasInteractiveOverlay Then Exit Sub

            EnterDispatch()
            Try
                If IsSlotAlive(_childPopup) Then
                    If MouseUpSlot(_childPopup, ptPx, button) Then
                        SafeInvalidate()
                        Exit Sub
                    End If
                End If

                If IsSlotAlive(_primary) Then
                    MouseUpSlot(_primary, ptPx, button)
                End If

                SafeInvalidate()
            Finally
                ExitDispatch()
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the release was delivered, or swallowed by a frozen slot. Except in
        ''' the frozen case, capture is cleared on every path, including when content throws, so a
        ''' stale capture cannot keep routing moves outside.
        ''' </summary>
        Private Shared Function MouseUpSlot(slot As OverlaySlot,
                                            ptPx As SKPoint,
                                            button As Windows.Forms.MouseButtons) As Boolean
            If Not IsSlotAlive(slot) Then
                Return False
            End If

            If slot.InputFrozen Then
                Return True
            End If

            Dim policy = slot.Layer.Policy

            If Not policy.AcceptsPointerInput Then
                slot.PointerCapturedByOverlay = False
                Return False
            End If

            ' Delivered when the press was captured, the policy captures outside, or the point is
            ' inside; a release inside a popup that never saw the press still reaches its content.
            Dim allowCapturedRelease =
                slot.PointerCapturedByOverlay OrElse
                policy.WantsPointerCaptureOutside OrElse
                IsPointerInsideOverlay(slot, ptPx)

            If Not allowCapturedRelease Then
                slot.PointerCapturedByOverlay = False
                Return False
            End If

            Try
                slot.Layer.Content.MouseUp(ptPx, button)
            Catch ex As Exception
            Finally
                slot.PointerCapturedByOverlay = False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' The child popup gets the wheel only when hovered or captured; otherwise the primary
        ''' receives it wherever the pointer is, as long as it accepts pointer input.
        ''' </summary>
        Public Sub MouseWheel(delta As Integer)
            If _disposed Then Exit Sub

            EnterDispatch()
            Try
                If IsSlotAlive(_childPopup) AndAlso CanProcessPointerInput(_childPopup) Then
                    If _childPopup.LastMoveInside OrElse _childPopup.PointerCapturedByOverlay Then
                        SafeMouseWheel(_childPopup, delta)
                        SafeInvalidate()
                        Exit Sub
                    End If
                End If

                If IsSlotAlive(_primary) AndAlso CanProcessPointerInput(_primary) Then
                    SafeMouseWheel(_primary, delta)
                    SafeInvalidate()
                End If
            Finally
                ExitDispatch()
            End Try
        End Sub

        ''' <summary>
        ''' Both slots lose hover; a slot holding capture is not sent MouseLeave, so a drag in
        ''' progress continues when the pointer leaves the host.
        ''' </summary>
        Public Sub MouseLeave()
            If Not HasInteractiveOverlay Then Exit Sub

            EnterDispatch()
            Try
                MouseLeaveSlot(_childPopup)
                MouseLeaveSlot(_primary)
                SafeInvalidate()
            Finally
                ExitDispatch()
            End Try
        End Sub

        Private Shared Sub MouseLeaveSlot(slot As OverlaySlot)
            If Not IsSlotAlive(slot) Then Exit Sub

            slot.LastMoveInside = False
            If Not slot.PointerCapturedByOverlay Then
                SafeMouseLeave(slot)
            End If
        End Sub

        ''' <summary>
        ''' Used by move and wheel routing: a frozen or non-interactive slot simply receives nothing
        ''' here, unlike the press, release and key paths, which claim the event.
        ''' </summary>
        Private Shared Function CanProcessPointerInput(slot As OverlaySlot) As Boolean
            If Not IsSlotAlive(slot) Then
                Return False
            End If

            If slot.InputFrozen Then
                Return False
            End If

            Return slot.Layer.Policy.AcceptsPointerInput
        End Function

        ''' <summary>
        ''' Bounds are checked first; precise hit testing is consulted only when the policy asks for
        ''' it, and then content lacking IOverlayPointerHitTest, or throwing, counts as outside.
        ''' </summary>
        Private Shared Function IsPointerInsideOverlay(slot As OverlaySlot,
                                                       ptPx As SKPoint) As Boolean
            If Not IsSlotAlive(slot) Then
                Return False
            End If

            If Not slot.Layer.Bounds.Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If

            If Not slot.Layer.Policy.RequiresPreciseHitTest Then
                Return True
            End If

            Dim hitTest = TryCast(slot.Layer.Content, IOverlayPointerHitTest)
            If hitTest Is Nothing Then
                Return False
            End If

            Try
                Return hitTest.HitTest(ptPx)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A child popup that neither handles nor blocks the key lets it reach the primary.
        ''' </summary>
        Public Function KeyDown(keyCode As Windows.Forms.Keys) As Boolean
            If Not HasInteractiveOverlay Then
                Return False
            End If

            EnterDispatch()
            Try
                If IsSlotAlive(_childPopup) AndAlso
                   KeyDownSlot(_childPopup, keyCode) Then
                    Return True
                End If

                If IsSlotAlive(_primary) Then
                    Return KeyDownSlot(_primary, keyCode)
                End If

                Return False
            Finally
                ExitDispatch()
            End Try
        End Function

        Private Shared Function KeyDownSlot(slot As OverlaySlot,
                                            keyCode As Windows.Forms.Keys) As Boolean
            If Not IsSlotAlive(slot) Then
                Return False
            End If

            If slot.InputFrozen Then
                Return True
            End If

            Dim policy = slot.Layer.Policy

            ' A slot that cannot take keys still consumes them when it blocks input behind, and an
            ' unhandled key in a blocking overlay is consumed as well.
            If Not policy.AcceptsKeyboardInput Then
                Return policy.BlocksInputBehind
            End If

            Dim handler = TryCast(slot.Layer.Content, IOverlayKeyboardHandler)
            If handler Is Nothing Then
                Return policy.BlocksInputBehind
            End If

            Dim handled As Boolean = False
            Try
                handled = handler.KeyDown(keyCode)
            Catch
                handled = False
            End Try

            Return handled OrElse policy.BlocksInputBehind
        End Function

        ''' <summary>
        ''' Follows the same child-first routing and blocking rules as KeyDown.
        ''' </summary>
        Public Function KeyUp(keyCode As Windows.Forms.Keys) As Boolean
            If Not HasInteractiveOverlay Then
                Return False
            End If

            EnterDispatch()
            Try
                If IsSlotAlive(_childPopup) AndAlso
                   KeyUpSlot(_childPopup, keyCode) Then
                    Return True
                End If

                If IsSlotAlive(_primary) Then
                    Return KeyUpSlot(_primary, keyCode)
                End If

                Return False
            Finally
                ExitDispatch()
            End Try
        End Function

        Private Shared Function KeyUpSlot(slot As OverlaySlot,
                                          keyCode As Windows.Forms.Keys) As Boolean
            If Not IsSlotAlive(slot) Then
                Return False
            End If

            If slot.InputFrozen Then
                Return True
            End If

            Dim policy = slot.Layer.Policy

            If Not policy.AcceptsKeyboardInput Then
                Return policy.BlocksInputBehind
            End If

            Dim handler = TryCast(slot.Layer.Content, IOverlayKeyboardHandler)
            If handler Is Nothing Then
                Return policy.BlocksInputBehind
            End If

            Dim handled As Boolean = False
            Try
                handled = handler.KeyUp(keyCode)
            Catch
                handled = False
            End Try

            Return handled OrElse policy.BlocksInputBehind
        End Function

        Public Function TextInput(text As String) As Boolean
            If Not HasInteractiveOverlay Then
                Return False
            End If

            ' Null or empty text is rejected before dispatch starts and reported as not handled.
            If String.IsNullOrEmpty(text) Then
                Return False
            End If

            EnterDispatch()
            Try
                If IsSlotAlive(_childPopup) AndAlso
                   TextInputSlot(_childPopup, text) Then
                    Return True
                End If

                If IsSlotAlive(_primary) Then
                    Return TextInputSlot(_primary, text)
                End If

                Return False
            Finally
                ExitDispatch()
            End Try
        End Function

        Private Shared Function TextInputSlot(slot As OverlaySlot,
                                              text As String) As Boolean
            If Not IsSlotAlive(slot) Then
                Return False
            End If

            If slot.InputFrozen Then
                Return True
            End If

            Dim policy = slot.Layer.Policy

            ' Text input is gated by AcceptsKeyboardInput like keys, but needs the separate
            ' IOverlayTextInputHandler interface on the content.
            If Not policy.AcceptsKeyboardInput Then
                Return policy.BlocksInputBehind
            End If

            Dim handler = TryCast(slot.Layer.Content, IOverlayTextInputHandler)
            If handler Is Nothing Then
                Return policy.BlocksInputBehind
            End If

            Dim handled As Boolean = False
            Try
                handled = handler.TextInput(text)
            Catch
                handled = False
            End Try

            Return handled OrElse policy.BlocksInputBehind
        End Function

        ''' <summary>
        ''' Drops hover and capture on both slots and cancels content interaction. InputFrozen is
        ''' cleared too, but a slot still animating is frozen again on its next RenderSlot frame.
        ''' </summary>
        Public Sub HostLostFocus()
            If Not HasInteractiveOverlay Then Exit Sub

            ResetSlotInteraction(_childPopup)
            ResetSlotInteraction(_primary)
            SafeInvalidate()
        End Sub

        Private Shared Sub ResetSlotInteraction(slot As OverlaySlot)
            If Not IsSlotAlive(slot) Then Exit Sub

            slot.LastMoveInside = False
            slot.PointerCapturedByOverlay = False
            slot.InputFrozen = False
            SafeCancelCurrentInteraction(slot)
        End Sub

        ''' <summary>
        ''' Restarts the primary's opening transition from now, optionally with new options; input
        ''' is frozen and interaction cancelled as for a fresh open, and the child popup is left
        ''' alone.
        ''' </summary>
        Public Sub ReplayOpenTransition(Optional transition As OverlayTransitionOptions = Nothing)
            If _disposed Then Exit Sub
            If Not IsSlotAlive(_primary) Then Exit Sub

            If transition IsNot Nothing Then
                _primary.Layer.Transition = transition
            End If

            _primary.Anim = AnimMode.Opening
            _primary.AnimStartStamp = System.Diagnostics.Stopwatch.GetTimestamp()
            _primary.InputFrozen = True
            _primary.LastMoveInside = False
            _primary.PointerCapturedByOverlay = False
            SafeCancelCurrentInteraction(_primary)
            SafeInvalidate()
        End Sub

        Public Sub Invalidate()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Content callbacks are wrapped so an exception from overlay content does not escape into
        ''' the host's input handling; SafeMouseDown turns a throw into False.
        ''' </summary>
        Private Shared Sub SafeMouseMove(slot As OverlaySlot,
                                         ptPx As SKPoint)
            Try
                slot.Layer.Content.MouseMove(ptPx)
            Catch ex As Exception
            End Try
        End Sub

        Private Shared Function SafeMouseDown(slot As OverlaySlot,
                                              ptPx As SKPoint,
                                              button As Windows.Forms.MouseButtons) As Boolean
            Try
                Return slot.Layer.Content.MouseDown(ptPx, button)
            Catch
                Return False
            End Try
        End Function

        Private Shared Sub SafeMouseWheel(slot As OverlaySlot,
                                          delta As Integer)
            Try
                slot.Layer.Content.MouseWheel(delta)
            Catch ex As Exception
            End Try
        End Sub

        Private Shared Sub SafeMouseLeave(slot As OverlaySlot)
            Try
                slot.Layer.Content.MouseLeave()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' MouseLeave is sent before CancelInteraction, each in its own Try, so a failure in the
        ''' first does not skip the cancel.
        ''' </summary>
        Private Shared Sub SafeCancelCurrentInteraction(slot As OverlaySlot)
            If Not IsSlotAlive(slot) Then Exit Sub

            Try
                slot.Layer.Content.MouseLeave()
            Catch ex As Exception
            End Try

            Try
                slot.Layer.Content.CancelInteraction()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Only content implementing IOverlayOutsidePointerHandler hears about outside presses;
        ''' other content is skipped.
        ''' </summary>
        Private Shared Sub NotifyOutsidePointerDown(slot As OverlaySlot,
                                                    ptPx As SKPoint,
                                                    button As Windows.Forms.MouseButtons)
            If Not IsSlotAlive(slot) Then Exit Sub

            Dim outsideHandler = TryCast(slot.Layer.Content, IOverlayOutsidePointerHandler)
            If outsideHandler Is Nothing Then Exit Sub

            Try
                outsideHandler.PointerDownOutside(ptPx, button)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Invalidate must run on the control's UI thread; from other threads it is posted with
        ''' BeginInvoke, and the posted delegate checks IsDisposed again because the control may be
        ''' disposed before it runs.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try
                If _hostControl Is Nothing OrElse _hostControl.IsDisposed Then Exit Sub

                If _hostControl.InvokeRequired Then
                    Try
                        _hostControl.BeginInvoke(
                            DirectCast(
                                Sub()
                                    Try
                                        If Not _hostControl.IsDisposed Then
                                            _hostControl.Invalidate()
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End Sub, MethodInvoker))
                    Catch ex As Exception
                    End Try
                    Exit Sub
                End If

                _hostControl.Invalidate()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Overlays are closed before the paint is disposed and the flag is set; afterwards show,
        ''' input and render calls return early, so the disposed paint is not used again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub

            Try
                CloseOverlayImmediate()
            Catch ex As Exception
            End Try

            Try
                _layerPaint.Dispose()
            Catch ex As Exception
            End Try

            _disposed = True
        End Sub

    End Class

End Namespace
