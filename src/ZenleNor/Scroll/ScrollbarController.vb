' Turns pointer and wheel input into changes of a shared ScrollModel position for a vertical
' scrollbar. Update must be called first with the host rectangle and heights, because every hit
' test asks ScrollbarLayout.Compute to rebuild the arrow, track and thumb rectangles from those
' cached values and the model's current position. MouseDown picks the pressed part and either
' steps once and starts arrow auto-repeat, starts a thumb drag, or pages from the track. MouseMove
' and MouseUp then continue or end that gesture. While RequiresPump is True the host must keep
' calling Tick, which advances the repeat by elapsed Stopwatch time. Most input methods return
' whether the position or the hover/press state changed.
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Scroll

    ''' <summary>
    ''' Internal scrollbar controller.
    ''' Owns cold path input state machine and invariants.
    ''' </summary>
    Friend NotInheritable Class ScrollbarController

        ''' <summary>
        ''' Hit-test regions of the scrollbar; None means the point is outside every region or
        ''' nothing can scroll.
        ''' </summary>
        Friend Enum Part
            None = 0
            UpArrow = 1
            DownArrow = 2
            Track = 3
            Thumb = 4
        End Enum

        ''' <summary>
        ''' Read-only snapshot of hover, press and drag flags, returned by GetState as a copy.
        ''' </summary>
        Friend Structure State
            Friend HoverPart As Part
            Friend DownPart As Part
            Friend Dragging As Boolean
        End Structure

        ''' <summary>
        ''' Auto-repeat tuning. Repeating starts 170 ms after the press, then speed ramps from 28%
        ''' to full over 240 ms. Full speed is one reference step (the row step, capped at 64 px)
        ''' per 92 ms, and a single tick never counts more than 34 ms of elapsed time.
        ''' </summary>
        Private Const REPEAT_INITIAL_DELAY_MS As Integer = 170
        Private Const REPEAT_TARGET_INTERVAL_MS As Single = 92.0!
        Private Const REPEAT_RAMP_DURATION_MS As Single = 240.0!
        Private Const REPEAT_MIN_VELOCITY_FACTOR As Single = 0.28!
        Private Const REPEAT_MAX_REFERENCE_STEP_PX As Single = 64.0!
        Private Const REPEAT_MIN_STEP_PX As Single = 1.0!
        Private Const REPEAT_MAX_TICK_MS As Long = 34

        Private ReadOnly _model As ScrollModel
        Private ReadOnly _metrics As ScrollMetrics
        Private ReadOnly _layout As ScrollbarLayout

        ''' <summary>
        ''' Cached by Update and used by every hit test and CanScroll, so they stay stale until
        ''' Update runs again.
        ''' </summary>
        Private _hostRect As SKRect = SKRect.Empty
        Private _contentHeight As Single
        Private _viewportHeight As Single

        Private _hover As Part = Part.None
        Private _down As Part = Part.None
        Private _dragging As Boolean
        ''' <summary>
        ''' Distance from the thumb top to the press point, kept so the thumb does not jump under
        ''' the cursor while dragging.
        ''' </summary>
        Private _dragOffsetY As Single

        Private _mouseDown As Boolean
        ''' <summary>
        ''' Remembers the pressed arrow even after the pointer leaves it, so returning to it can
        ''' resume the repeat; _down shows the press only while the pointer is over it.
        ''' </summary>
        Private _pressedArrowPart As Part = Part.None
        Private _repeatPart As Part = Part.None
        Private _repeatRowStepPx As Single
        Private _repeatDirection As Integer
        Private _repeatLastTickMs As Long
        ''' <summary>
        ''' Fractional pixels left over from earlier repeat ticks, added into the next tick so slow
        ''' speeds still move.
        ''' </summary>
        Private _repeatCarryPx As Single
        Private ReadOnly _repeatSw As New Stopwatch

        Friend Sub New(model As ScrollModel, metrics As ScrollMetrics, layout As ScrollbarLayout)
            If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))

            _model = model
            _metrics = metrics
            _layout = layout
        End Sub

        ''' <summary>
        ''' Inputs are snapped and clamped to be non-negative. If the content can no longer scroll,
        ''' interaction is cleared, except during a press, which is left for MouseUp to end.
        ''' </summary>
        Friend Sub Update(hostRect As SKRect, contentHeight As Single, viewportHeight As Single)
            _hostRect = PixelSnap.SnapRectHalf(hostRect)
            _contentHeight = Math.Max(0.0F, PixelSnap.SnapHalf(contentHeight))
            _viewportHeight = Math.Max(0.0F, PixelSnap.SnapHalf(viewportHeight))

            If Not CanScroll() AndAlso Not _mouseDown Then
                ResetInteraction()
            End If
        End Sub

        Friend Function GetState() As State
            Return New State() With {
                .HoverPart = _hover,
                .DownPart = _down,
                .Dragging = _dragging
            }
        End Function

        ''' <summary>
        ''' True while an arrow is held and repeating; the host keeps calling Tick until it turns
        ''' False.
        ''' </summary>
        Friend ReadOnly Property RequiresPump As Boolean
            Get
                Return _mouseDown AndAlso (_repeatPart = Part.UpArrow OrElse _repeatPart = Part.DownArrow) AndAlso _repeatDirection <> 0
            End Get
        End Property

        ''' <summary>
        ''' Returns whether the repeat moved the position on this call.
        ''' </summary>
        Friend Function Tick() As Boolean
            If Not _mouseDown Then Return False
            Return If(_repeatPart = Part.UpArrow OrElse _repeatPart = Part.DownArrow, ProcessArrowAutoRepeat(), False)
        End Function

        Friend Function MouseMove(pt As SKPoint) As Boolean
            Dim oldHover = _hover
            Dim oldPosition = _model.Position

            If Not CanScroll() Then
                _hover = Part.None
                Return oldHover <> _hover
            End If

            ' Arrows are tested before the thumb and the thumb before the track, because the thumb
            ' lies inside the track rectangle.
            Dim geo = _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)

            If geo.UpRect.Contains(pt) Then
                _hover = Part.UpArrow
            ElseIf geo.DownRect.Contains(pt) Then
                _hover = Part.DownArrow
            ElseIf geo.ThumbRect.Contains(pt) Then
                _hover = Part.Thumb
            ElseIf geo.TrackRect.Contains(pt) Then
                _hover = Part.Track
            Else
                _hover = Part.None
            End If

            ' The thumb top follows the pointer minus the grab offset, is clamped into the track,
            ' and maps linearly to position. Example: track top 20, track 200 high, thumb 50 gives
            ' travel 150; pointer 105 with offset 10 gives thumbY 95, ratio 0.5, and with
            ' MaxPosition 400 the position becomes 200.
            If _dragging Then
                Dim thumbY = PixelSnap.SnapHalf(pt.Y - _dragOffsetY)
                Dim travel = geo.TrackRect.Height - geo.ThumbRect.Height

                ' Zero travel means the thumb fills the track; the position is pinned to 0 and the
                ' division below is skipped.
                If travel <= 0.0F Then
                    _model.Position = 0
                    Return _model.Position <> oldPosition OrElse oldHover <> _hover
                End If

                If thumbY < geo.TrackRect.Top Then thumbY = geo.TrackRect.Top
                If thumbY > geo.TrackRect.Top + travel Then thumbY = geo.TrackRect.Top + travel

                Dim ratio = Clamp01((thumbY - geo.TrackRect.Top) / travel)
                _model.Position = CInt(_model.MaxPosition * ratio)

                Return _model.Position <> oldPosition OrElse oldHover <> _hover
            End If

            ' While an arrow is held, leaving it stops the repeat and clears the pressed look;
            ' coming back restarts the repeat, and its initial delay, from that moment.
            If _mouseDown AndAlso (_pressedArrowPart = Part.UpArrow OrElse _pressedArrowPart = Part.DownArrow) Then
                Dim stillOnPressedArrow =
                    (_pressedArrowPart = Part.UpArrow AndAlso geo.UpRect.Contains(pt)) OrElse
                    (_pressedArrowPart = Part.DownArrow AndAlso geo.DownRect.Contains(pt))

                If stillOnPressedArrow Then
                    _down = _pressedArrowPart

                    ' Skipped while already repeating, so moves over the held arrow do not restart
                    ' the stopwatch each time.
                    If Not RequiresPump Then
                        StartAutoRepeat(_pressedArrowPart, If(_pressedArrowPart = Part.UpArrow, -1, +1))
                    End If
                Else
                    _down = Part.None
                    StopAutoRepeat()
                End If
            End If

            Return oldHover <> _hover
        End Function

        ''' <summary>
        ''' rowStepPx sets both the single arrow step and the repeat's reference step; pageFactor is
        ''' the fraction of the viewport height moved by a track click, clamped to 0.1 through 1.
        ''' </summary>
        Friend Function MouseDown(pt As SKPoint, rowStepPx As Single, pageFactor As Single) As Boolean
            If Not CanScroll() Then Return False

            _mouseDown = True
            _repeatRowStepPx = Math.Max(1.0F, PixelSnap.SnapHalf(rowStepPx))

            Dim oldPosition = _model.Position
            Dim geo = _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)

            If geo.UpRect.Contains(pt) Then
                _pressedArrowPart = Part.UpArrow
                _down = Part.UpArrow
                ApplyArrowStep(-1)
                StartAutoRepeat(Part.UpArrow, -1)
                Return True
            End If

            If geo.DownRect.Contains(pt) Then
                _pressedArrowPart = Part.DownArrow
                _down = Part.DownArrow
                ApplyArrowStep(+1)
                StartAutoRepeat(Part.DownArrow, +1)
                Return True
            End If

            If geo.ThumbRect.Contains(pt) Then
                _pressedArrowPart = Part.None
                _down = Part.Thumb
                StopAutoRepeat()
                _dragging = True
                ' Grab offset measured from the thumb top.
                _dragOffsetY = pt.Y - geo.ThumbRect.Top
                Return True
            End If

            StopAutoRepeat()
            _pressedArrowPart = Part.None
            _down = Part.None

            ' A track click pages toward the pointer side of the thumb. Example: viewport 300 with
            ' pageFactor 0.9 gives a step of 270 px; a click exactly on a thumb edge moves
            ' nothing.
            If geo.TrackRect.Contains(pt) Then
                Dim pf = Math.Max(0.1F, Math.Min(1.0F, pageFactor))
                Dim [step] = CInt(_viewportHeight * pf)

                If pt.Y < geo.ThumbRect.Top Then
                    _model.ScrollBy(-[step])
                ElseIf pt.Y > geo.ThumbRect.Bottom Then
                    _model.ScrollBy(+[step])
                End If

                ' A track page keeps _mouseDown set until MouseUp, but starts no repeat.
                If _model.Position <> oldPosition Then
                    Return True
                End If

                ' Nothing moved (for example already at the end), so no press is kept.
                _mouseDown = False
                Return False
            End If

            _mouseDown = False
            Return False
        End Function

        ''' <summary>
        ''' Ends every gesture but leaves hover as is; returns whether anything was active to clear.
        ''' </summary>
        Friend Function MouseUp() As Boolean
            Dim hadInteractionState = _dragging _
                OrElse _mouseDown _
                OrElse _down <> Part.None _
                OrElse _pressedArrowPart <> Part.None _
                OrElse _repeatPart <> Part.None

            _dragging = False
            _dragOffsetY = 0.0F
            _mouseDown = False
            _pressedArrowPart = Part.None
            _down = Part.None
            StopAutoRepeat()

            Return hadInteractionState
        End Function

        ''' <summary>
        ''' During a press only hover is cleared, so a drag or repeat continues outside the host;
        ''' otherwise all state is reset.
        ''' </summary>
        Friend Function MouseLeave() As Boolean
            If _mouseDown Then
                Dim oldHover = _hover
                _hover = Part.None
                Return oldHover <> _hover
            End If

            Dim hadInteractionState = HasInteractionState()
            ResetInteraction()
            Return hadInteractionState
        End Function

        ''' <summary>
        ''' Reports whether a wheel event would move the position. Positive delta scrolls toward 0
        ''' because the pixel delta is negated. Example: delta 240 with step 40 gives 2 notches and
        ''' -80 px.
        ''' </summary>
        Friend Function CanMouseWheel(delta As Integer, stepPx As Single) As Boolean
            If Not CanScroll() Then Return False
            If delta = 0 Then Return False

            stepPx = Math.Max(1.0F, PixelSnap.SnapHalf(stepPx))

            Dim notches = ResolveWheelNotches(delta)
            If notches = 0 Then Return False

            Dim deltaPx = CInt((-notches) * stepPx)

            If deltaPx < 0 Then Return _model.Position > 0
            If deltaPx > 0 Then Return _model.Position < _model.MaxPosition

            Return False
        End Function

        Friend Function MouseWheel(delta As Integer, stepPx As Single) As Boolean
            If Not CanMouseWheel(delta, stepPx) Then Return False

            ' Recomputes the same notches and step as CanMouseWheel before scrolling.
            stepPx = Math.Max(1.0F, PixelSnap.SnapHalf(stepPx))

            Dim oldPosition = _model.Position
            Dim notches = ResolveWheelNotches(delta)
            Dim deltaPx = CInt((-notches) * stepPx)

            _model.ScrollBy(deltaPx)
            Return _model.Position <> oldPosition
        End Function

        ''' <summary>
        ''' Moves the least distance that brings top..bottom into the viewport; when the range is
        ''' taller than the viewport its top wins. Example: position 100, viewport 300, range
        ''' 450..500 gives 200; range 450..900 gives Min(600, 450) = 450.
        ''' </summary>
        Friend Function EnsureVisible(top As Single, bottom As Single) As Boolean
            Dim oldPosition = _model.Position

            If Not CanScroll() Then
                _model.Position = 0
                Return _model.Position <> oldPosition
            End If

            top = PixelSnap.SnapHalf(top)
            bottom = PixelSnap.SnapHalf(bottom)

            Dim pos As Single = _model.Position

            If top < pos Then
                pos = top
            ElseIf bottom > pos + _viewportHeight Then
                pos = Math.Min(bottom - _viewportHeight, top)
            End If

            If pos < 0.0F Then pos = 0.0F
            If pos > _model.MaxPosition Then pos = _model.MaxPosition

            _model.Position = CInt(pos)
            Return _model.Position <> oldPosition
        End Function

        ''' <summary>
        ''' Any non-arrow part stops the repeat instead. Restarting the stopwatch makes the initial
        ''' delay count from this call.
        ''' </summary>
        Private Sub StartAutoRepeat(p As Part, direction As Integer)
            If p <> Part.UpArrow AndAlso p <> Part.DownArrow Then
                StopAutoRepeat()
                Return
            End If

            _repeatPart = p
            _repeatDirection = Math.Sign(direction)
            _repeatCarryPx = 0.0F
            _repeatLastTickMs = 0
            _repeatSw.Restart()
        End Sub

        Private Sub StopAutoRepeat()
            _repeatPart = Part.None
            _repeatDirection = 0
            _repeatCarryPx = 0.0F
            _repeatLastTickMs = 0

            If _repeatSw.IsRunning Then
                _repeatSw.Stop()
            End If
        End Sub

        ''' <summary>
        ''' Time-based repeat step. Example: row step 20 px at full ramp gives 20/92 ≈ 0.217 px/ms;
        ''' a capped 34 ms tick yields 7.39 px, so it scrolls 7 and carries 0.39.
        ''' </summary>
        Private Function ProcessArrowAutoRepeat() As Boolean
            If _repeatPart <> Part.UpArrow AndAlso _repeatPart <> Part.DownArrow Then Return False
            If Not _mouseDown Then Return False
            If _repeatDirection = 0 Then Return False
            If _repeatRowStepPx <= 0.0F Then Return False

            ' A stopped stopwatch is restarted and this tick waits.
            If Not _repeatSw.IsRunning Then
                _repeatSw.Restart()
                _repeatLastTickMs = 0
                Return False
            End If

            Dim nowMs = _repeatSw.ElapsedMilliseconds
            If nowMs < REPEAT_INITIAL_DELAY_MS Then Return False

            ' The first tick after the delay measures elapsed time from the end of the delay, not
            ' from the press.
            If _repeatLastTickMs <= 0 Then
                _repeatLastTickMs = REPEAT_INITIAL_DELAY_MS
            End If

            Dim dtMs = nowMs - _repeatLastTickMs
            If dtMs <= 0 Then Return False
            If dtMs > REPEAT_MAX_TICK_MS Then dtMs = REPEAT_MAX_TICK_MS

            _repeatLastTickMs = nowMs

            Dim activeMs As Single = Math.Max(0.0F, CSng(nowMs - REPEAT_INITIAL_DELAY_MS))
            Dim ramp = ComputeRepeatRamp(activeMs)

            Dim refStepPx = Math.Min(_repeatRowStepPx, REPEAT_MAX_REFERENCE_STEP_PX)
            If refStepPx < REPEAT_MIN_STEP_PX Then refStepPx = REPEAT_MIN_STEP_PX

            Dim velocityPxPerMs = (refStepPx / REPEAT_TARGET_INTERVAL_MS) * ramp
            Dim scaledDeltaPx = (velocityPxPerMs * dtMs) + _repeatCarryPx

            Dim stepPx = CInt(Math.Truncate(scaledDeltaPx))
            _repeatCarryPx = scaledDeltaPx - stepPx

            ' Amounts under one whole pixel stay in the carry, and the tick returns without
            ' scrolling until they add up.
            If stepPx < 1 Then
                If scaledDeltaPx < REPEAT_MIN_STEP_PX Then Return False

                stepPx = 1
                _repeatCarryPx = 0.0F
            End If

            Dim oldPosition = _model.Position
            _model.ScrollBy(_repeatDirection * stepPx)

            Return _model.Position <> oldPosition
        End Function

        ''' <summary>
        ''' One whole row step in the given direction; the step is converted with CInt and never
        ''' falls below 1 px.
        ''' </summary>
        Private Sub ApplyArrowStep(direction As Integer)
            If direction = 0 Then Return

            Dim stepPx = CInt(_repeatRowStepPx)
            If stepPx < 1 Then stepPx = 1

            _model.ScrollBy(Math.Sign(direction) * stepPx)
        End Sub

        Private Function IsAtRepeatBoundary() As Boolean
            If _repeatDirection < 0 Then Return _model.Position <= 0
            If _repeatDirection > 0 Then Return _model.Position >= _model.MaxPosition
            Return True
        End Function

        ''' <summary>
        ''' Smoothstep from 0.28 to 1 across the ramp. Example: 120 ms gives t 0.5, ease 0.5 and
        ''' factor 0.28 + 0.72 × 0.5 = 0.64.
        ''' </summary>
        Private Shared Function ComputeRepeatRamp(activeMs As Single) As Single
            If activeMs <= 0.0F Then Return REPEAT_MIN_VELOCITY_FACTOR

            Dim t As Single = activeMs / REPEAT_RAMP_DURATION_MS
            If t < 0.0F Then t = 0.0F
            If t > 1.0F Then t = 1.0F

            Dim easeInOut As Single = t * t * (3.0F - (2.0F * t))
            Return REPEAT_MIN_VELOCITY_FACTOR + ((1.0F - REPEAT_MIN_VELOCITY_FACTOR) * easeInOut)
        End Function

        ''' <summary>
        ''' Scrolling needs a non-empty host, a positive viewport, content taller than it and a
        ''' positive MaxPosition.
        ''' </summary>
        Private Function CanScroll() As Boolean
            If _hostRect.IsEmpty Then Return False
            If _viewportHeight <= 0.0F OrElse _contentHeight <= _viewportHeight Then Return False
            If _model Is Nothing OrElse _model.MaxPosition <= 0 Then Return False
            Return True
        End Function

        ''' <summary>
        ''' 120 delta units make one notch. Smaller deltas count as one notch in their direction;
        ''' larger ones truncate, so 200 gives 1.
        ''' </summary>
        Private Shared Function ResolveWheelNotches(delta As Integer) As Integer
            If delta = 0 Then Return 0
            If Math.Abs(delta) >= 120 Then Return CInt(Math.Truncate(delta / 120.0R))
            Return Math.Sign(delta)
        End Function

        ''' <summary>
        ''' Unlike MouseUp, this also clears hover.
        ''' </summary>
        Private Sub ResetInteraction()
            _dragging = False
            _dragOffsetY = 0.0F
            _mouseDown = False
            _pressedArrowPart = Part.None
            _hover = Part.None
            _down = Part.None
            StopAutoRepeat()
        End Sub

        ''' <summary>
        ''' Includes hover, so MouseLeave reports a change even when only hover was set.
        ''' </summary>
        Private Function HasInteractionState() As Boolean
            Return _dragging _
                OrElse _mouseDown _
                OrElse _hover <> Part.None _
                OrElse _down <> Part.None _
                OrElse _pressedArrowPart <> Part.None _
                OrElse _repeatPart <> Part.None
        End Function

        Private Shared Function Clamp01(v As Single) As Single
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

    End Class

End Namespace
