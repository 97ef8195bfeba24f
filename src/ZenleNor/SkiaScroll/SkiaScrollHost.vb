' Turns pixel heights into the integer range of a ScrollModel and answers virtualization and
' hit-test queries from the model's Position. Paint, GetVisibleRange and HitTestIndex read the
' rect and heights stored by Update, so they depend on Update having run. Mouse, wheel and
' visibility calls go to a ScrollbarController built over the same model, metrics and layout, so
' scrolling done there shows up directly in Offset.
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.SkiaScroll

    ''' <summary>
    ''' Inner host of the scroll system. Owns the model and controller and holds the
    ''' metrics, layout and painter it is given. The adapter holds a reference to this
    ''' host and forwards all calls through it.
    ''' </summary>
    Friend NotInheritable Class SkiaScrollHost
        Implements IDisposable

        Friend Sub UpdateThemeContext(ctx As JalriRexContext)
            _painter.UpdateThemeContext(ctx)
        End Sub

        ''' <summary>
        ''' Created here and shared with the controller; its Position is the scroll offset, read and
        ''' written as a whole number.
        ''' </summary>
        Private ReadOnly _model As ZenleNor.Scroll.ScrollModel
        Private ReadOnly _metrics As ZenleNor.Scroll.ScrollMetrics
        Private ReadOnly _layout As ZenleNor.Scroll.ScrollbarLayout
        Private ReadOnly _controller As ZenleNor.Scroll.ScrollbarController
        Private ReadOnly _painter As ZenleNor.Scroll.ScrollbarPainter

        Private _hostRect As SKRect = SKRect.Empty
        Private _contentHeight As Single
        Private _viewportHeight As Single
        Private _disposed As Boolean

        Friend Sub New(metrics As ZenleNor.Scroll.ScrollMetrics,
                       layout As ZenleNor.Scroll.ScrollbarLayout,
                       painter As ZenleNor.Scroll.ScrollbarPainter)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
            If painter Is Nothing Then Throw New ArgumentNullException(NameOf(painter))
            _model = New ZenleNor.Scroll.ScrollModel()
            _metrics = metrics
            _layout = layout
            _controller = New ZenleNor.Scroll.ScrollbarController(_model, _metrics, _layout)
            _painter = painter
        End Sub

        Friend ReadOnly Property Offset As Single
            Get
                Return _model.Position
            End Get
        End Property

        ''' <summary>
        ''' Updates geometry (frame resize / layout sync). The model is updated
        ''' before the controller.
        ''' </summary>
        Friend Sub Update(hostRect As SKRect, contentHeight As Single, viewportHeight As Single)
            If _disposed Then Return
            _hostRect = hostRect
            _contentHeight = Math.Max(0.0F, contentHeight)
            _viewportHeight = Math.Max(0.0F, viewportHeight)

            ' When nothing can scroll, the model range collapses to 0,0, but the controller still
            ' receives the geometry.
            If _hostRect.IsEmpty OrElse _viewportHeight <= 0.0F OrElse _contentHeight <= _viewportHeight Then
                _model.Update(0, 0)
                _controller.Update(_hostRect, _contentHeight, _viewportHeight)
                Return
            End If

            ' Heights are rounded up: content 1000.2 with viewport 300 gives maximum 1001 and
            ' large change 300.
            Dim maximum As Integer = Math.Max(0, CInt(Math.Ceiling(_contentHeight)))
            Dim largeChange As Integer = Math.Max(0, CInt(Math.Ceiling(_viewportHeight)))

            _model.Update(maximum, largeChange)
            _controller.Update(_hostRect, _contentHeight, _viewportHeight)
        End Sub

        Friend Function Tick() As Boolean
            If _disposed Then Return False
            Return _controller.Tick()
        End Function

        Friend ReadOnly Property RequiresPump As Boolean
            Get
                If _disposed Then Return False
                Return _controller.RequiresPump
            End Get
        End Property

        Friend Sub Paint(canvas As SKCanvas, dpi As Single, isHover As Boolean)
            ' Uses the same not-scrollable conditions as Update, so no bar is drawn when the
            ' content fits.
            If _disposed OrElse canvas Is Nothing OrElse _hostRect.IsEmpty OrElse _viewportHeight <= 0.0F OrElse
               _contentHeight <= _viewportHeight Then
                Return
            End If

            Dim effectiveDpi = dpi
            ' Repeats the adapter's fallback to 1 for callers that reach Paint directly.
            If effectiveDpi <= 0.0F OrElse Single.IsNaN(effectiveDpi) OrElse Single.IsInfinity(effectiveDpi) Then
                effectiveDpi = 1.0F
            End If

            Dim geometry = _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)
            ' When the layout yields an empty track or thumb, nothing is drawn and the controller
            ' state is not read.
            If geometry.TrackRect.IsEmpty OrElse geometry.ThumbRect.IsEmpty Then Return

            Dim state = _controller.GetState()
            _painter.Paint(canvas, effectiveDpi, geometry, state, isHover)
        End Sub

        ''' <summary>
        ''' Populates firstIndex, rowsToDraw, and startY for virtualization.
        ''' Returns an empty range when there are no rows or no viewport.
        ''' </summary>
        Friend Sub GetVisibleRange(rowH As Single, totalItems As Integer,
                                   ByRef firstIndex As Integer, ByRef rowsToDraw As Integer,
                                   ByRef startY As Single, contentTop As Single)
            firstIndex = 0
            rowsToDraw = 0
            startY = contentTop

            If _disposed OrElse rowH <= 0.0F OrElse totalItems <= 0 OrElse _viewportHeight <= 0.0F Then Return

            Dim pixelOffset As Single = _model.Position
            ' Example: offset 130 and rowH 20 give firstIndex 6 and topOffset 10, so drawing
            ' starts 10 px above contentTop.
            firstIndex = CInt(Math.Floor(pixelOffset / rowH))
            If firstIndex < 0 Then firstIndex = 0
            ' Clamped so that an offset past the last row still yields a valid index.
            If firstIndex > totalItems - 1 Then firstIndex = totalItems - 1

            Dim topOffset As Single = pixelOffset - (firstIndex * rowH)
            startY = contentTop - topOffset

            ' Two extra rows cover partly visible rows at the top and bottom; a viewport of 100 at
            ' rowH 20 gives 7.
            rowsToDraw = CInt(Math.Ceiling(_viewportHeight / rowH)) + 2
            If rowsToDraw < 0 Then rowsToDraw = 0
        End Sub

        Friend Function HitTestIndex(pt As SKPoint, contentRect As SKRect, rowH As Single, totalItems As Integer) As Integer
            If _disposed OrElse totalItems <= 0 OrElse rowH <= 0.0F OrElse Not contentRect.Contains(pt) Then Return -1

            Dim pixelOffset As Single = _model.Position
            ' Maps the point into content coordinates: top 50, Y 95, offset 130 and rowH 20 give
            ' floor(175 / 20) = 8.
            Dim index = CInt(Math.Floor((pt.Y - contentRect.Top + pixelOffset) / rowH))
            If index < 0 OrElse index >= totalItems Then Return -1

            Return index
        End Function

        Friend Function MouseMove(pt As SKPoint) As Boolean
            If _disposed Then Return False
            Return _controller.MouseMove(pt)
        End Function

        Friend Function MouseDown(pt As SKPoint, rowStepPx As Single, pageFactor As Single) As Boolean
            If _disposed Then Return False
            Return _controller.MouseDown(pt, rowStepPx, pageFactor)
        End Function

        Friend Function MouseUp() As Boolean
            If _disposed Then Return False
            Return _controller.MouseUp()
        End Function

        Friend Function MouseLeave() As Boolean
            If _disposed Then Return False
            Return _controller.MouseLeave()
        End Function

        Friend Function CanMouseWheel(delta As Integer, stepPx As Single) As Boolean
            If _disposed Then Return False
            Return _controller.CanMouseWheel(delta, stepPx)
        End Function

        Friend Function MouseWheel(delta As Integer, stepPx As Single) As Boolean
            If _disposed Then Return False
            Return _controller.MouseWheel(delta, stepPx)
        End Function

        Friend Function EnsureVisible(top As Single, bottom As Single) As Boolean
            If _disposed Then Return False
            Return _controller.EnsureVisible(top, bottom)
        End Function

        Friend Function ScrollToOffset(offsetPx As Single) As Boolean
            If _disposed Then Return False

            Dim before As Integer = _model.Position
            ' NaN, infinite and non-positive offsets all scroll to the top.
            If Single.IsNaN(offsetPx) OrElse Single.IsInfinity(offsetPx) OrElse offsetPx <= 0.0F Then
                _model.Position = 0
                Return _model.Position <> before
            End If

            ' Rounded with Math.Round's default to-even rule, so 2.5 becomes 2, then capped at
            ' Integer.MaxValue so that CInt cannot overflow.
            Dim clampedOffset As Double = Math.Min(CDbl(Integer.MaxValue), Math.Round(CDbl(offsetPx)))
            _model.Position = CInt(clampedOffset)
            ' Reports whether Position changed, so callers repaint only on real movement.
            Return _model.Position <> before
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Only the flag is set; members that check it then return False or -1, or do nothing.
            _disposed = True
        End Sub

    End Class

End Namespace
