' Joins a scroll model, a scrollbar controller, a layout and a painter into one scroll surface
' measured in pixels. Update turns the float content and viewport heights into the whole-pixel
' range the model uses, or zeroes the model when nothing can scroll, and passes the float sizes to
' the controller. The model's position then feeds row selection in GetVisibleRange, hit testing in
' HitTestIndex and the thumb geometry in Paint. Input and Tick calls go straight to the
' controller, which shares the same model.
Imports JalriRex.Theming
Imports JalriRex.Scroll
Imports SkiaSharp

Namespace JalriRex.SkiaScroll

    Friend NotInheritable Class SkiaScrollHost
        Implements IDisposable

        ''' <summary>
        ''' Created here and handed to the controller, so positions the controller changes are read
        ''' back through Offset.
        ''' </summary>
        Private ReadOnly _model As ScrollModel
        Private ReadOnly _metrics As ScrollMetrics
        Private ReadOnly _layout As ScrollbarLayout
        Private ReadOnly _controller As ScrollbarController
        Private ReadOnly _painter As ScrollbarPainter

        Private _hostRect As SKRect = SKRect.Empty
        Private _contentHeight As Single
        Private _viewportHeight As Single
        Private _disposed As Boolean

        Friend Sub UpdateThemeContext(ctx As ThemeContext)
            _painter.UpdateThemeContext(ctx)
        End Sub

        Friend Sub New(
        metrics As ScrollMetrics,
        layout As ScrollbarLayout,
        painter As ScrollbarPainter)

            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
            If painter Is Nothing Then Throw New ArgumentNullException(NameOf(painter))

            _model = New ScrollModel()
            _metrics = metrics
            _layout = layout
            _controller = New ScrollbarController(_model, _metrics, _layout)
            _painter = painter
        End Sub

        Public ReadOnly Property Offset As Single
            Get
                Return _model.Position
            End Get
        End Property

        Public Sub Update(
        hostRect As SKRect,
        contentHeight As Single,
        viewportHeight As Single)

            If _disposed Then Return

            _hostRect = hostRect
            _contentHeight = Math.Max(0.0F, contentHeight)
            _viewportHeight = Math.Max(0.0F, viewportHeight)

            If _hostRect.IsEmpty OrElse _viewportHeight <= 0.0F OrElse
           _contentHeight <= _viewportHeight Then

                ' A zero-length model stands for content that fits, while the controller still
                ' receives the real sizes.
                _model.Update(0, 0)
                _controller.Update(_hostRect, _contentHeight, _viewportHeight)
                Return
            End If

            ' Heights round up to whole pixels: content of 1000.2 becomes 1001 and a 399.5
            ' viewport becomes 400.
            Dim total As Integer =
            Math.Max(0, CInt(Math.Ceiling(_contentHeight)))

            Dim viewport As Integer =
            Math.Max(0, CInt(Math.Ceiling(_viewportHeight)))

            _model.Update(total, viewport)
            _controller.Update(_hostRect, _contentHeight, _viewportHeight)
        End Sub

        Public Function Tick() As Boolean
            If _disposed Then Return False
            Return _controller.Tick()
        End Function

        Public Sub Paint(
        canvas As SKCanvas,
        dpi As Single,
        isHover As Boolean)

            If _disposed OrElse canvas Is Nothing Then Return
            If _hostRect.IsEmpty OrElse _viewportHeight <= 0.0F Then Return
            ' No scrollbar is painted when the content fits in the viewport.
            If _contentHeight <= _viewportHeight Then Return

            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0F
            End If

            ' Geometry is recomputed on each paint from the current model position, so it follows
            ' scrolling without a separate update.
            Dim geo As ScrollbarLayout.Geometry =
            _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)

            ' Nothing is drawn when the layout yields an empty track or thumb.
            If geo.TrackRect.IsEmpty OrElse geo.ThumbRect.IsEmpty Then Return

            Dim st As ScrollbarController.State =
            _controller.GetState()

            _painter.Paint(canvas, dpi, geo, st, isHover)
        End Sub

        Public Sub GetVisibleRange(
        rowH As Single,
        totalItems As Integer,
        ByRef firstIndex As Integer,
        ByRef rowsToDraw As Integer,
        ByRef startY As Single,
        contentTop As Single)

            firstIndex = 0
            rowsToDraw = 0
            startY = contentTop

            If _disposed OrElse rowH <= 0.0F OrElse totalItems <= 0 OrElse
           _viewportHeight <= 0.0F Then Return

            Dim position As Single = _model.Position

            ' The top row is the one holding the scroll position, clamped into the item range so a
            ' position past the end still names the last item.
            firstIndex = CInt(Math.Floor(position / rowH))
            If firstIndex < 0 Then firstIndex = 0
            If firstIndex > totalItems - 1 Then firstIndex = totalItems - 1

            Dim rowOffset As Single = position - (firstIndex * rowH)
            ' startY sits above contentTop by the part of the first row already scrolled away:
            ' position 50 with rowH 20 gives row 2 and startY contentTop - 10.
            startY = contentTop - rowOffset

            ' Two rows beyond those that fit are added, so a row cut off at the top and one cut
            ' off at the bottom are both included.
            rowsToDraw = CInt(Math.Ceiling(_viewportHeight / rowH)) + 2
            If rowsToDraw < 0 Then rowsToDraw = 0
        End Sub

        Public Function HitTestIndex(
        pt As SKPoint,
        contentRect As SKRect,
        rowH As Single,
        totalItems As Integer) As Integer

            If _disposed Then Return -1

            If totalItems <= 0 OrElse rowH <= 0.0F Then Return -1
            If Not contentRect.Contains(pt) Then Return -1

            Dim position As Single = _model.Position
            ' Adding the scroll position turns the point into a content coordinate: 35 px below
            ' the top at position 50 with rowH 20 gives floor(85 / 20) = 4.
            Dim index As Integer =
            CInt(Math.Floor((pt.Y - contentRect.Top + position) / rowH))

            ' Points below the last row give -1 rather than a clamped index.
            If index < 0 OrElse index >= totalItems Then Return -1
            Return index
        End Function

        Public Function MouseMove(pt As SKPoint) As Boolean
            If _disposed Then Return False
            Return _controller.MouseMove(pt)
        End Function

        Public Function MouseDown(
        pt As SKPoint,
        rowStepPx As Single,
        pageFactor As Single) As Boolean

            If _disposed Then Return False
            Return _controller.MouseDown(pt, rowStepPx, pageFactor)
        End Function

        Public Function MouseUp() As Boolean
            If _disposed Then Return False
            Return _controller.MouseUp()
        End Function

        Public Sub MouseLeave()
            If _disposed Then Return
            _controller.MouseLeave()
        End Sub

        Public Function MouseWheel(
        delta As Integer,
        stepPx As Single) As Boolean

            If _disposed Then Return False
            Return _controller.MouseWheel(delta, stepPx)
        End Function

        Public Sub EnsureVisible(
        top As Single,
        bottom As Single)

            If _disposed Then Return
            _controller.EnsureVisible(top, bottom)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Only sets the flag, after which members that check it return early; the model and
            ' controller are not released here.
            _disposed = True
        End Sub

    End Class
End Namespace
