' Wraps a SkiaScrollHost for a Windows Forms surface, adding input cleanup, a 16 ms repeat timer
' and a repaint callback. The owner calls Update with the host rectangle, scale and content height
' whenever layout changes, then uses GetVisibleRange and HitTestIndex to place rows and Draw to
' paint the scrollbar. Mouse handlers forward to the host. A consumed press starts the timer,
' which calls the host's Tick until mouse up, leave, cancel, a change in scrollability or Dispose
' stops it. Changes the host reports are passed on through the optional invalidate callback.
Imports System.Windows.Forms
Imports JalriRex.Theming
Imports JalriRex.SkiaScroll
Imports SkiaSharp

Namespace JalriRex.SkiaScroll

    Friend NotInheritable Class SkiaScrollAdapter
        Implements IDisposable

        Private ReadOnly _host As SkiaScrollHost
        Private ReadOnly _invalidate As Action
        ''' <summary>
        ''' Repeat timer that drives the host's Tick while a press is held, firing about 62 times a
        ''' second at its 16 ms interval.
        ''' </summary>
        Private ReadOnly _pump As Timer

        Private _hostRect As SKRect = SKRect.Empty
        Private _contentHeight As Single
        Private _viewportHeight As Single
        Private _dpi As Single = 1.0F

        ''' <summary>
        ''' Scrollability from the previous Update. It starts False, so the first Update with
        ''' scrollable content also resets host interaction.
        ''' </summary>
        Private _lastCanScroll As Boolean
        Private _pumping As Boolean
        Private _disposed As Boolean

        Friend Sub New(
        metrics As JalriRex.Scroll.ScrollMetrics,
        layout As JalriRex.Scroll.ScrollbarLayout,
        painter As JalriRex.Scroll.ScrollbarPainter,
        Optional invalidate As Action = Nothing)

            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
            If painter Is Nothing Then Throw New ArgumentNullException(NameOf(painter))

            _host = New SkiaScrollHost(metrics, layout, painter)
            _invalidate = invalidate

            _pump = New Timer() With {
            .Interval = 16
        }
            AddHandler _pump.Tick, AddressOf OnPumpTick
        End Sub

        Friend Sub UpdateThemeContext(ctx As ThemeContext)
            If _disposed OrElse ctx Is Nothing Then Return
            _host.UpdateThemeContext(ctx)
        End Sub

        Public ReadOnly Property Offset As Single
            Get
                Return _host.Offset
            End Get
        End Property

        Public ReadOnly Property IsPumping As Boolean
            Get
                Return _pumping
            End Get
        End Property

        Public Sub Update(
        hostRect As SKRect,
        dpi As Single,
        contentHeight As Single)

            If _disposed Then Return

            Dim prevHostRect As SKRect = _hostRect
            Dim prevContentHeight As Single = _contentHeight
            Dim prevViewportHeight As Single = _viewportHeight
            Dim prevDpi As Single = _dpi

            Dim newDpi As Single = dpi
            ' Zero, negative, NaN or infinite scale falls back to 1 so painting never gets an
            ' unusable factor.
            If newDpi <= 0 OrElse Single.IsNaN(newDpi) OrElse Single.IsInfinity(newDpi) Then
                newDpi = 1.0F
            End If

            Dim newHostRect As SKRect = hostRect
            Dim newContentHeight As Single = Math.Max(0.0F, contentHeight)
            ' The viewport is the host rectangle's own height, clamped at zero like the content
            ' height.
            Dim newViewportHeight As Single = Math.Max(0.0F, hostRect.Height)

            ' Half a pixel of slack: content 400.3 tall in a 400 viewport is not scrollable, but
            ' 400.6 is.
            Dim canScroll As Boolean = newContentHeight > newViewportHeight + 0.5F

            If canScroll <> _lastCanScroll Then
                ' When the scrollbar appears or vanishes, the repeat timer, any held press and the
                ' hover are dropped so no stale interaction carries into the new layout.
                StopPump()
                _host.MouseUp()
                _host.MouseLeave()
            End If

            _hostRect = newHostRect
            _dpi = newDpi
            _contentHeight = newContentHeight
            _viewportHeight = newViewportHeight

            ' The fields are stored first, so later GetVisibleRange, HitTestIndex and Draw calls
            ' read the same geometry the host was given.
            _host.Update(_hostRect, _contentHeight, _viewportHeight)

            _lastCanScroll = canScroll

            ' A repaint is requested only when an input changed, so repeated identical Update
            ' calls from layout passes do not trigger redraws.
            If prevHostRect <> _hostRect OrElse
            prevContentHeight <> _contentHeight OrElse
            prevViewportHeight <> _viewportHeight OrElse
            prevDpi <> _dpi Then
                RequestInvalidate()
            End If
        End Sub

        Public Function GetVisibleRange(
        rowH As Single,
        totalItems As Integer) As VisibleRange

            Dim result As New VisibleRange()

            Dim firstIndex As Integer = 0
            Dim rowsToDraw As Integer = 0
            Dim startY As Single = _hostRect.Top

            ' The host fills the index, row count and start Y, using the host rectangle's top as
            ' the content top, and leaves them at their defaults for unusable input.
            _host.GetVisibleRange(
            rowH,
            totalItems,
            firstIndex,
            rowsToDraw,
            startY,
            _hostRect.Top)

            ' Empty result: a LastIndex of -1 with zero rows makes a loop from FirstIndex to
            ' LastIndex draw nothing.
            If totalItems <= 0 OrElse rowH <= 0 OrElse _viewportHeight <= 0 Then
                result.FirstIndex = 0
                result.LastIndex = -1
                result.RowsToDraw = 0
                result.StartY = startY
                result.PixelOffset = 0
                result.ContentTop = 0
                result.ContentBottom = 0
                result.ViewportBottom = _hostRect.Bottom
                Return result
            End If

            Dim contentTop As Single = Offset
            Dim contentBottom As Single = contentTop + _viewportHeight
            ' Example: Offset 50 and rowH 20 give firstIndex 2 and pixelOffset 10; with a 100 px
            ' viewport the host asks for 7 rows, so lastIndex is the smaller of totalItems - 1 and
            ' 8.
            Dim pixelOffset As Single = contentTop - (firstIndex * rowH)

            Dim lastIndex As Integer =
            Math.Min(totalItems - 1, firstIndex + rowsToDraw - 1)

            result.FirstIndex = firstIndex
            result.LastIndex = lastIndex
            result.RowsToDraw = rowsToDraw
            result.StartY = startY
            result.PixelOffset = pixelOffset
            result.ContentTop = contentTop
            result.ContentBottom = contentBottom
            result.ViewportBottom = _hostRect.Bottom

            Return result
        End Function

        Public Function HitTestIndex(
    pt As SKPoint,
    rowH As Single,
    totalItems As Integer) As Integer

            If _disposed Then Return -1

            ' The stored host rectangle serves as the content area, so the result is -1 until
            ' Update has supplied a non-empty rectangle.
            Return _host.HitTestIndex(pt, _hostRect, rowH, totalItems)
        End Function

        Public Sub EnsureVisible(
        top As Single,
        bottom As Single)

            If _disposed Then Return
            _host.EnsureVisible(top, bottom)
            ' Repaints in every case, since the host does not report whether the position moved.
            RequestInvalidate()
        End Sub

        Public Sub Draw(
    canvas As SKCanvas,
    isHover As Boolean)

            If _disposed OrElse canvas Is Nothing Then Return
            _host.Paint(canvas, _dpi, isHover)
        End Sub

        Public Function MouseMove(pt As SKPoint) As Boolean
            If _disposed Then Return False

            Dim changed As Boolean = _host.MouseMove(pt)
            If changed Then RequestInvalidate()
            Return changed
        End Function

        Public Function MouseDown(
        pt As SKPoint,
        rowStepPx As Single,
        pageFactor As Single) As Boolean

            If _disposed Then Return False

            Dim consumed As Boolean =
            _host.MouseDown(pt, rowStepPx, pageFactor)

            If consumed Then
                ' Only a consumed press starts the timer, so holding it keeps advancing through
                ' the host's Tick.
                StartPump()
                RequestInvalidate()
            End If

            Return consumed
        End Function

        Public Function MouseUp() As Boolean
            If _disposed Then Return False

            Dim consumed As Boolean = _host.MouseUp()
            ' The timer stops whether or not the host consumed the release.
            StopPump()

            If consumed Then RequestInvalidate()
            Return consumed
        End Function

        Public Sub MouseLeave()
            If _disposed Then Return

            _host.MouseLeave()
            StopPump()
            RequestInvalidate()
        End Sub

        Public Function MouseWheel(
        delta As Integer,
        stepPx As Single) As Boolean

            If _disposed Then Return False

            Dim consumed As Boolean = _host.MouseWheel(delta, stepPx)
            If consumed Then RequestInvalidate()
            Return consumed
        End Function

        Public Sub CancelInteraction()
            If _disposed Then Return

            StopPump()
            _host.MouseUp()
            _host.MouseLeave()
            RequestInvalidate()
        End Sub

        Private Sub StartPump()
            ' The flag stops Start and Stop from being issued twice and tells OnPumpTick whether
            ' ticks are still wanted.
            If _pumping Then Return
            _pumping = True
            _pump.Start()
        End Sub

        Private Sub StopPump()
            If Not _pumping Then Return
            _pumping = False
            _pump.Stop()
        End Sub

        Private Sub OnPumpTick(sender As Object, e As EventArgs)
            ' A tick that arrives after the timer was stopped or the adapter was disposed is
            ' ignored.
            If _disposed OrElse Not _pumping Then Return
            If _host.Tick() Then RequestInvalidate()
        End Sub

        Private Sub RequestInvalidate()
            If _disposed Then Return
            _invalidate?.Invoke()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            ' The timer is stopped and unhooked before it and the host are disposed, and a second
            ' Dispose call returns at once.
            StopPump()

            RemoveHandler _pump.Tick, AddressOf OnPumpTick
            _pump.Dispose()

            _host.Dispose()
        End Sub

        ''' <summary>
        ''' Result of GetVisibleRange: the row index span, the Y at which FirstIndex is drawn, how
        ''' far that row is scrolled past the top, and the visible content span in content
        ''' coordinates.
        ''' </summary>
        Friend NotInheritable Class VisibleRange
            Public Property FirstIndex As Integer
            Public Property LastIndex As Integer
            Public Property RowsToDraw As Integer
            Public Property StartY As Single
            Public Property PixelOffset As Single
            Public Property ContentTop As Single
            Public Property ContentBottom As Single
            Public Property ViewportBottom As Single
        End Class

    End Class

End Namespace
