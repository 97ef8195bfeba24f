' Sits between a control and the scroll host. It sanitises DPI and heights, keeps the last host
' rect and heights, and turns host results into repaint requests through the optional invalidate
' action. Mouse input is forwarded to the host. After each press or move, the adapter checks the
' host's RequiresPump to start or stop a 15 ms repeat clock, whose ticks call back into the host
' while a press is latched. _leftButtonPressed gates that pump: only a handled MouseDown sets it.
Imports ZenleNor.Scroll
Imports ZenleNor.Theming
Imports SkiaSharp
Namespace ZenleNor.SkiaScroll

    ''' <summary>
    ''' Composition root for the custom scroll system. Holds pixel space, forwards
    ''' geometry inputs into the internal host, and owns the auto-scroll repeat pump.
    ''' </summary>
    Friend NotInheritable Class SkiaScrollAdapter
        Implements IDisposable

        ''' <summary>
        ''' Visible row range returned to the paint routine.
        ''' </summary>
        Friend NotInheritable Class VisibleRange
            Friend Property FirstIndex As Integer
            Friend Property LastIndex As Integer
            Friend Property RowsToDraw As Integer
            Friend Property StartY As Single
            ''' <summary>
            ''' The part of FirstIndex's row scrolled above the top edge, while ContentTop holds the
            ''' whole scroll offset and ContentBottom adds the viewport height to it.
            ''' </summary>
            Friend Property PixelOffset As Single
            Friend Property ContentTop As Single
            Friend Property ContentBottom As Single
            Friend Property ViewportBottom As Single
        End Class

        Private ReadOnly _metrics As ScrollMetrics
        Private ReadOnly _host As SkiaScrollHost
        Private ReadOnly _invalidate As Action
        Private ReadOnly _repeatClock As DRAVOLIOScrollRepeatClock

        Private _hostRect As SKRect = SKRect.Empty
        Private _contentHeight As Single
        Private _viewportHeight As Single
        Private _dpi As Single = 1.0F
        ''' <summary>
        ''' Scrollability from the previous Update, used to notice the moment content stops
        ''' overflowing the viewport.
        ''' </summary>
        Private _lastCanScroll As Boolean
        ''' <summary>
        ''' Set by a handled MouseDown and cleared by MouseUp, CancelInteraction and Dispose;
        ''' StartPump does nothing unless it is set.
        ''' </summary>
        Private _leftButtonPressed As Boolean
        Private _pumping As Boolean
        Private _disposed As Boolean

        Friend Sub New(metrics As ScrollMetrics, layout As ScrollbarLayout, painter As ScrollbarPainter,
                       Optional invalidate As Action = Nothing)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
            If painter Is Nothing Then Throw New ArgumentNullException(NameOf(painter))
            _metrics = metrics
            _host = New SkiaScrollHost(metrics, layout, painter)
            _invalidate = invalidate
            ' The clock captures the synchronization context current while this constructor runs,
            ' so pump ticks run on that context.
            _repeatClock = New DRAVOLIOScrollRepeatClock(AddressOf OnPumpTick, 15)
        End Sub

        Friend Sub UpdateThemeContext(ctx As JalriRexContext)
            If Not _disposed AndAlso ctx IsNot Nothing Then
                _host.UpdateThemeContext(ctx)
            End If
        End Sub

        Friend ReadOnly Property Offset As Single
            Get
                Return _host.Offset
            End Get
        End Property

        Friend ReadOnly Property IsPumping As Boolean
            Get
                Return _pumping
            End Get
        End Property

        ''' <summary>
        ''' Receives pixel-space maps computed by the helper plus a single DPI value.
        ''' Owns all the thumb/range math and DPI scaling internally.
        ''' </summary>
        Friend Sub Update(hostRect As SKRect, dpi As Single, contentHeight As Single)
            If _disposed Then Return

            Dim previousHostRect = _hostRect
            Dim previousContentHeight = _contentHeight
            Dim previousViewportHeight = _viewportHeight
            Dim previousDpi = _dpi

            Dim resolvedDpi = dpi
            ' A non-positive, NaN or infinite DPI falls back to 1.
            If resolvedDpi <= 0.0F OrElse Single.IsNaN(resolvedDpi) OrElse Single.IsInfinity(resolvedDpi) Then
                resolvedDpi = 1.0F
            End If

            Dim nextHostRect = hostRect
            Dim nextContentHeight = Math.Max(0.0F, contentHeight)
            Dim nextViewportHeight = Math.Max(0.0F, hostRect.Height)
            ' Half a pixel of slack: content of 400.3 over a 400 viewport is not scrollable, but
            ' 400.6 is.
            Dim canScroll = nextContentHeight > nextViewportHeight + 0.5F

            ' When content stops overflowing and no press is latched, any pump is stopped and the
            ' host's drag and hover are released so that no stale interaction survives.
            If _lastCanScroll AndAlso Not canScroll AndAlso Not _leftButtonPressed Then
                _leftButtonPressed = False
                StopPump()
                _host.MouseUp()
                _host.MouseLeave()
            End If

            _hostRect = nextHostRect
            _dpi = resolvedDpi
            _contentHeight = nextContentHeight
            _viewportHeight = nextViewportHeight

            ' The metrics are the same instance the host's controller was built with, so the DPI
            ' is pushed before host.Update recomputes geometry.
            _metrics.UpdateDpi(_dpi)
            _host.Update(_hostRect, _contentHeight, _viewportHeight)

            _lastCanScroll = canScroll

            ' Repaints only when an input actually changed, so repeated layout passes with the
            ' same values cause no extra invalidations.
            If previousHostRect <> _hostRect OrElse
               previousContentHeight <> _contentHeight OrElse
               previousViewportHeight <> _viewportHeight OrElse
               previousDpi <> _dpi Then
                RequestInvalidate()
            End If
        End Sub

        Friend Function GetVisibleRange(rowH As Single, totalItems As Integer) As VisibleRange
            Dim result As New VisibleRange()

            Dim firstIndex As Integer = 0
            Dim rowsToDraw As Integer = 0
            Dim startY As Single = _hostRect.Top

            ' The host fills firstIndex, rowsToDraw and startY. With rowH 20, offset 130 and
            ' viewport 100, it gives first row 6, 7 rows, and startY 10 px above the host top.
            _host.GetVisibleRange(rowH, totalItems, firstIndex, rowsToDraw, startY, _hostRect.Top)

            ' The empty case reports LastIndex -1, so a loop from FirstIndex to LastIndex draws
            ' nothing.
            If totalItems <= 0 OrElse rowH <= 0.0F OrElse _viewportHeight <= 0.0F Then
                result.FirstIndex = 0
                result.LastIndex = -1
                result.RowsToDraw = 0
                result.StartY = startY
                result.PixelOffset = 0.0F
                result.ContentTop = 0.0F
                result.ContentBottom = 0.0F
                result.ViewportBottom = _hostRect.Bottom
                Return result
            End If

            Dim pixelOffset As Single = Offset
            Dim topOffset As Single = pixelOffset - (firstIndex * rowH)
            ' Continuing the example with 10 items, the last index is min(9, 6 + 7 - 1) = 9; the
            ' extra rows can run past the list, which is why the value is clamped.
            Dim lastIndex As Integer = Math.Min(totalItems - 1, firstIndex + rowsToDraw - 1)

            result.FirstIndex = firstIndex
            result.LastIndex = lastIndex
            result.RowsToDraw = rowsToDraw
            result.StartY = startY
            result.PixelOffset = topOffset
            result.ContentTop = pixelOffset
            result.ContentBottom = pixelOffset + _viewportHeight
            result.ViewportBottom = _hostRect.Bottom

            Return result
        End Function

        Friend Function HitTestIndex(pt As SKPoint, rowH As Single, totalItems As Integer) As Integer
            If _disposed Then Return -1
            ' The host rect serves as the content rect, so points outside it return -1.
            Return _host.HitTestIndex(pt, _hostRect, rowH, totalItems)
        End Function

        Friend Sub EnsureVisible(top As Single, bottom As Single)
            If _disposed Then Return
            If _host.EnsureVisible(top, bottom) Then
                RequestInvalidate()
            End If
        End Sub

        Friend Sub ScrollToOffset(offsetPx As Single)
            If _disposed Then Return
            If _host.ScrollToOffset(offsetPx) Then
                RequestInvalidate()
            End If
        End Sub

        Friend Sub Draw(canvas As SKCanvas, isHover As Boolean)
            If _disposed OrElse canvas Is Nothing Then Return
            _host.Paint(canvas, _dpi, isHover)
        End Sub

        Friend Function MouseMove(pt As SKPoint) As Boolean
            If _disposed Then Return False
            Dim handled = _host.MouseMove(pt)
            If _host.RequiresPump Then
                StartPump()
            ElseIf _pumping Then
                StopPump()
            End If
            If handled Then RequestInvalidate()
            Return handled
        End Function

        Friend Function MouseDown(pt As SKPoint, rowStepPx As Single, pageFactor As Single) As Boolean
            If _disposed Then Return False
            Dim handled = _host.MouseDown(pt, rowStepPx, pageFactor)
            If handled Then
                ' The press must be latched before StartPump, which returns at once without it.
                _leftButtonPressed = True
                If _host.RequiresPump Then
                    StartPump()
                Else
                    StopPump()
                End If
                RequestInvalidate()
            End If
            Return handled
        End Function

        Friend Function MouseUp() As Boolean
            If _disposed Then Return False

            ' Releasing the button clears the latch and stops the pump whether or not the host
            ' handled the release.
            Dim handled = _host.MouseUp()
            _leftButtonPressed = False
            StopPump()
            If handled Then RequestInvalidate()
            Return handled
        End Function

        ''' <summary>
        ''' Cursor left the host. Releases hover state in the scroll host and stops
        ''' the pump when it is no longer required. Does NOT touch _leftButtonPressed —
        ''' that flag is set only by MouseDown and tracks real mouse-button state,
        ''' not cursor presence over the host.
        ''' </summary>
        Friend Sub MouseLeave()
            If _disposed Then Return

            Dim handled = _host.MouseLeave()
            Dim hadPump = _pumping
            If Not _host.RequiresPump Then StopPump()
            ' Also repaints when a pump was running, since it may have just been stopped.
            If handled OrElse hadPump Then RequestInvalidate()
        End Sub

        Friend Function CanMouseWheel(delta As Integer, stepPx As Single) As Boolean
            If _disposed Then Return False
            Return _host.CanMouseWheel(delta, stepPx)
        End Function

        Friend Function MouseWheel(delta As Integer, stepPx As Single) As Boolean
            If _disposed Then Return False
            Dim handled = _host.MouseWheel(delta, stepPx)
            If handled Then RequestInvalidate()
            Return handled
        End Function

        ''' <summary>
        ''' Hard reset for capture-loss / form-deactivate scenarios. Releases press
        ''' latch, thumb drag, hover, and stops the repeat pump. Unlike MouseLeave,
        ''' this ignores _leftButtonPressed and pumping guards — the caller knows
        ''' the interaction context is lost.
        ''' </summary>
        Friend Sub CancelInteraction()
            If _disposed Then Return

            Dim hadPump = _pumping
            _leftButtonPressed = False
            StopPump()

            ' MouseUp runs first. MouseLeave is the left operand of OrElse, so it is always
            ' called, and either result triggers a repaint.
            Dim handled = _host.MouseUp()
            handled = _host.MouseLeave() OrElse handled
            If handled OrElse hadPump Then RequestInvalidate()
        End Sub

        ' ─── Pump ──────────────────────────────────────────────────────────────

        Private Sub StartPump()
            ' Pumping needs a latched press, and a second call while pumping does nothing.
            If Not _leftButtonPressed OrElse _pumping Then Return
            _pumping = True
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerPressure(ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.ScrollAdapter, "SkiaScrollAdapter.StartPump")
            _repeatClock.Start()
        End Sub

        Private Sub StopPump()
            If Not _pumping Then Return
            _pumping = False
            _repeatClock.Stop()
        End Sub

        Private Sub OnPumpTick()
            ' Runs on the repeat clock's captured context; a tick posted before a Stop arrives
            ' here with _pumping False and is ignored.
            If _disposed OrElse Not _pumping Then Return
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.ScrollAdapter, "SkiaScrollAdapter.OnPumpTick")

            ' If the latch is gone, the host drag is released and the pump stopped instead of
            ' ticking.
            If Not _leftButtonPressed Then
                Dim handled = _host.MouseUp()
                StopPump()
                If handled Then RequestInvalidate()
                Return
            End If

            If Not _host.RequiresPump Then
                StopPump()
                Return
            End If

            ' Each tick lets the host advance its repeat action, and a repaint follows only when
            ' the host reports a change.
            If _host.Tick() Then RequestInvalidate()
        End Sub

        Private Sub RequestInvalidate()
            If _disposed Then Return
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInvalidation(ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.ScrollAdapter, "SkiaScrollAdapter.RequestInvalidate")
            ' Without an invalidate action, changes are still applied, but nothing is repainted
            ' from here.
            _invalidate?.Invoke()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _leftButtonPressed = False
            ' The pump is stopped before the clock is disposed, and the host is disposed last.
            StopPump()
            _repeatClock.Dispose()
            _host.Dispose()
        End Sub

    End Class

End Namespace
