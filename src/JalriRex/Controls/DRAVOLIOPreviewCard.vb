' A zoomable, pannable, rotatable image preview card drawn with SkiaSharp. SetPreview stores a
' bitmap together with an ownership flag, and clearing or disposing the card releases that bitmap
' only when it is owned. Mouse input turns into zoom, pan and toolbar actions that change shared
' view state: _zoom, _panX, _panY and _rotationDeg. Render reads that state every frame.
' DrawBitmapPreview records the viewport rectangle in _lastViewportBoundsPx, and ZoomAtPoint later
' uses it to zoom around a pointer, so cursor-anchored zoom only works after at least one bitmap
' frame has been drawn.
Imports SkiaSharp
Imports JalriRex
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Input
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Controls
''' <summary>
''' DRAVOLIO preview card component.
''' </summary>
Public NotInheritable Class DRAVOLIOPreviewCard
    Inherits ControlsBase

    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPreviewCard))

    ''' <summary>
    ''' This is the contract that Render passes to every draw helper, where it is used to resolve
    ''' corner radii and draw the card shadow.
    ''' </summary>
    Private Shared ReadOnly _renderContract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPreviewCard))

    ''' <summary>
    ''' A single shared cubic sampling setting, reused by every bitmap draw in DrawBitmapPreview
    ''' whatever the current zoom.
    ''' </summary>
    Private Shared ReadOnly _imageSampling As New SKSamplingOptions(
        SKCubicResampler.Mitchell)

    ' ----------------------------------------------------------------
    ' Internal controls / state
    ' ----------------------------------------------------------------
    Private ReadOnly _primitives As New SurfacePrimitivesPainter()
    Private ReadOnly _shadow As New SurfaceShadowPainter()
    ''' <summary>
    ''' Keyed by the fixed string "preview" in OnMouseDown, so all clicks on the image share one
    ''' double-click history.
    ''' </summary>
    Private ReadOnly _doubleClick As New DRAVOLIODoubleClickTracker(Of String)()
    ''' <summary>
    ''' Cleared at the start of every Render and rendered again only when ShouldDrawToolbar allows
    ''' it; its HitTest decides hover, press and release actions.
    ''' </summary>
    Private ReadOnly _toolbar As New PreviewToolbar()

    ''' <summary>
    ''' The bitmap being shown, or Nothing when the card is in its empty state; HasPreview and most
    ''' input handlers test this reference.
    ''' </summary>
    Private _bitmap As SKBitmap = Nothing
    ''' <summary>
    ''' When True, DisposeCurrentBitmap disposes _bitmap before dropping it; when False, the caller
    ''' keeps responsibility for the bitmap.
    ''' </summary>
    Private _ownsBitmap As Boolean = False

    ''' <summary>
    ''' The snapped clip rectangle of the last bitmap frame, in pixels. It is Empty until a bitmap
    ''' has been drawn, and is reset to Empty whenever the bitmap changes or is cleared, so
    ''' ZoomAtPoint never anchors to a stale layout.
    ''' </summary>
    Private _lastViewportBoundsPx As SKRect = SKRect.Empty

    Private _title As String = String.Empty
    Private _subtitle As String = String.Empty

    ''' <summary>
    ''' Multiplier applied on top of the fit-to-viewport base scale; 1 means the image fills 92
    ''' percent of the tighter viewport axis.
    ''' </summary>
    Private _zoom As Single = 1.0F
    Private _minZoom As Single = 0.35F
    Private _maxZoom As Single = 6.0F
    Private _zoomStep As Single = 0.12F
    Private _enableWheelZoom As Boolean = True

    ''' <summary>
    ''' Pixel offset of the image centre from the viewport centre. Input can push it out of range,
    ''' but ClampPan pulls it back and writes the result here during each render.
    ''' </summary>
    Private _panX As Single = 0.0F
    Private _panY As Single = 0.0F

    Private _isDragging As Boolean = False
    ''' <summary>
    ''' Pointer position and pan values captured at mouse down; each move then sets pan to the start
    ''' pan plus the pointer delta, so repeated moves do not accumulate error.
    ''' </summary>
    Private _dragStartPt As SKPoint
    Private _dragStartPanX As Single = 0.0F
    Private _dragStartPanY As Single = 0.0F

    ''' <summary>
    ''' Degrees of clockwise canvas rotation, kept in the range 0 to under 360 by NormalizeRotation;
    ''' the toolbar only changes it in 90 degree steps.
    ''' </summary>
    Private _rotationDeg As Single = 0.0F

    ''' <summary>
    ''' Toolbar button under the pointer, and the button where the left press started; a toolbar
    ''' action fires only when release happens over that same button.
    ''' </summary>
    Private _hoverAction As PreviewAction = PreviewAction.None
    Private _pressedAction As PreviewAction = PreviewAction.None

    Private _emptyText As String = "Select an item to preview"
    Private _drawEmptySurface As Boolean = False

    Private _drawSurface As Boolean = True
    Private _showToolbar As Boolean = True
    Private _showToolbarOnlyOnHover As Boolean = False
    Private _isHovering As Boolean = False

    ''' <summary>
    ''' Guards Dispose so that the bitmap and painters are released only once, even if Dispose is
    ''' called again.
    ''' </summary>
    Private _disposedLocal As Boolean

    ' ----------------------------------------------------------------
    ' Events
    ' ----------------------------------------------------------------
    Public Event ExpandRequested As EventHandler

    ' ================================================================
    ' Create
    ' ================================================================
    Public Shared Function Create() As DRAVOLIOPreviewCard
        Return New DRAVOLIOPreviewCard()
    End Function

    ''' <summary>
    ''' Gives the same result as Create, because every value set here equals its field initializer;
    ''' it spells those defaults out for the caller.
    ''' </summary>
    Public Shared Function [Default]() As DRAVOLIOPreviewCard
        Return New DRAVOLIOPreviewCard() _
            .WithToolbar(True) _
            .WithToolbarOnlyOnHover(False) _
            .WithWheelZoom(True) _
            .WithEmptyText("Select an item to preview")
    End Function

    ' ================================================================
    ' Properties
    ' ================================================================
    Public ReadOnly Property HasPreview As Boolean
        Get
            ' True only while a bitmap is held; a card that shows only a title still reports
            ' False.
            Return _bitmap IsNot Nothing
        End Get
    End Property

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' A null title is stored as an empty string, and a redraw is requested only when the
            ' text changes under ordinal comparison.
            Dim v As String = If(value, String.Empty)
            If Not String.Equals(_title, v, StringComparison.Ordinal) Then
                _title = v
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property Subtitle As String
        Get
            Return _subtitle
        End Get
        Set(value As String)
            Dim v As String = If(value, String.Empty)
            If Not String.Equals(_subtitle, v, StringComparison.Ordinal) Then
                _subtitle = v
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property EmptyText As String
        Get
            Return _emptyText
        End Get
        Set(value As String)
            Dim v As String = If(value, String.Empty)
            If Not String.Equals(_emptyText, v, StringComparison.Ordinal) Then
                _emptyText = v
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property DrawEmptySurface As Boolean
        Get
            Return _drawEmptySurface
        End Get
        Set(value As Boolean)
            If _drawEmptySurface <> value Then
                _drawEmptySurface = value
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property DrawSurface As Boolean
        Get
            Return _drawSurface
        End Get
        Set(value As Boolean)
            If _drawSurface <> value Then
                _drawSurface = value
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property ShowToolbar As Boolean
        Get
            Return _showToolbar
        End Get
        Set(value As Boolean)
            If _showToolbar <> value Then
                _showToolbar = value
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property ShowToolbarOnlyOnHover As Boolean
        Get
            Return _showToolbarOnlyOnHover
        End Get
        Set(value As Boolean)
            If _showToolbarOnlyOnHover <> value Then
                _showToolbarOnlyOnHover = value
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property EnableWheelZoom As Boolean
        Get
            Return _enableWheelZoom
        End Get
        Set(value As Boolean)
            ' Changing this does not trigger a redraw, because wheel zoom only affects input
            ' handling and not what is drawn.
            If _enableWheelZoom <> value Then _enableWheelZoom = value
        End Set
    End Property

    Public Property Zoom As Single
        Get
            Return _zoom
        End Get
        Set(value As Single)
            ' Clamp maps NaN or infinity to _minZoom. For example, with the default range, setting
            ' 10 stores 6 and setting 0.1 stores 0.35. Changes smaller than 0.0001 are ignored and
            ' do not redraw.
            Dim v As Single = Clamp(value, _minZoom, _maxZoom)
            If Math.Abs(_zoom - v) < 0.0001F Then Return
            _zoom = v
            InvalidateVisual()
        End Set
    End Property

    Public Property MinZoom As Single
        Get
            Return _minZoom
        End Get
        Set(value As Single)
            ' Non-positive or non-finite values fall back to 0.35, and the result is capped at the
            ' current MaxZoom. Assigning Zoom to itself afterwards re-clamps the current zoom into
            ' the new range.
            Dim v As Single = SafePositive(value, 0.35F)
            If v > _maxZoom Then v = _maxZoom
            If Math.Abs(_minZoom - v) < 0.0001F Then Return
            _minZoom = v
            Zoom = _zoom
        End Set
    End Property

    Public Property MaxZoom As Single
        Get
            Return _maxZoom
        End Get
        Set(value As Single)
            ' Mirror of MinZoom: invalid input falls back to 6, the value is raised to at least
            ' MinZoom, and the current zoom is re-clamped. For example, a zoom of 5 becomes 3 when
            ' MaxZoom is set to 3.
            Dim v As Single = SafePositive(value, 6.0F)
            If v < _minZoom Then v = _minZoom
            If Math.Abs(_maxZoom - v) < 0.0001F Then Return
            _maxZoom = v
            Zoom = _zoom
        End Set
    End Property

    Public Property ZoomStep As Single
        Get
            Return _zoomStep
        End Get
        Set(value As Single)
            ' Stored without a redraw. Because the result stays between 0.01 and 1, a wheel notch
            ' changes zoom by 1 to 100 percent, and a step of 1 zooms out to the 0.01 floor
            ' factor.
            _zoomStep = Clamp(SafePositive(value, 0.12F), 0.01F, 1.0F)
        End Set
    End Property

    ' ================================================================
    ' Public API
    ' ================================================================
    Public Sub SetPreview(bitmap As SKBitmap,
                          Optional title As String = Nothing,
                          Optional subtitle As String = Nothing,
                          Optional resetView As Boolean = True,
                          Optional takeOwnership As Boolean = True)
        Dim titleText As String = If(title, String.Empty)
        Dim subtitleText As String = If(subtitle, String.Empty)

        ' Passing the same bitmap again only updates the title, subtitle and ownership. resetView
        ' is honoured only when one of those differs; if nothing changed, the call returns without
        ' resetting the view or redrawing.
        If ReferenceEquals(_bitmap, bitmap) Then
            If Not String.Equals(_title, titleText, StringComparison.Ordinal) _
                OrElse Not String.Equals(_subtitle, subtitleText, StringComparison.Ordinal) _
                OrElse _ownsBitmap <> takeOwnership Then
                _title = titleText
                _subtitle = subtitleText
                _ownsBitmap = takeOwnership
                If resetView Then ResetViewCore()
                InvalidateVisual()
            End If
            Return
        End If

        ' A different bitmap replaces the old one, which is disposed first only if it was owned.
        ' The viewport rectangle is cleared because the new image has not yet been laid out.
        DisposeCurrentBitmap()
        _bitmap = bitmap
        _ownsBitmap = takeOwnership
        _title = titleText
        _subtitle = subtitleText
        _lastViewportBoundsPx = SKRect.Empty
        If resetView Then ResetViewCore()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Returns the card to its empty state. Any owned bitmap is released, and all pointer, toolbar
    ''' and view state is dropped so that no drag or pressed button carries over to the next
    ''' preview.
    ''' </summary>
    Public Sub ClearPreview()
        DisposeCurrentBitmap()
        _title = String.Empty
        _subtitle = String.Empty
        _doubleClick.Reset()
        _isDragging = False
        _hoverAction = PreviewAction.None
        _pressedAction = PreviewAction.None
        _lastViewportBoundsPx = SKRect.Empty
        _toolbar.Clear()
        ResetViewCore()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Besides zoom, this also resets pan and rotation, because ResetViewCore restores all four
    ''' view values.
    ''' </summary>
    Public Sub ResetZoom()
        ResetViewCore()
        InvalidateVisual()
    End Sub

    ' ================================================================
    ' Fluent API
    ' ================================================================
    Public Function SetBounds(bounds As SKRect) As DRAVOLIOPreviewCard
        BoundsLogical = bounds
        Return Me
    End Function

    Public Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPreviewCard
        ' Converts the position and size to edge coordinates; for example, (10, 20, 100, 50)
        ' becomes left 10, top 20, right 110 and bottom 70.
        BoundsLogical = New SKRect(x, y, x + width, y + height)
        Return Me
    End Function

    Public Function WithBounds(bounds As SKRect) As DRAVOLIOPreviewCard
        Return SetBounds(bounds)
    End Function

    Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPreviewCard
        Return SetBounds(x, y, width, height)
    End Function

    Public Function WithTitle(title As String) As DRAVOLIOPreviewCard
        Me.Title = title
        Return Me
    End Function

    Public Function WithSubtitle(subtitle As String) As DRAVOLIOPreviewCard
        Me.Subtitle = subtitle
        Return Me
    End Function

    Public Function WithEmptyText(text As String) As DRAVOLIOPreviewCard
        Me.EmptyText = text
        Return Me
    End Function

    Public Function WithPreview(bitmap As SKBitmap,
                                Optional title As String = Nothing,
                                Optional subtitle As String = Nothing,
                                Optional resetView As Boolean = True,
                                Optional takeOwnership As Boolean = True) As DRAVOLIOPreviewCard
        SetPreview(bitmap, title, subtitle, resetView, takeOwnership)
        Return Me
    End Function

    Public Function WithoutPreview() As DRAVOLIOPreviewCard
        ClearPreview()
        Return Me
    End Function

    Public Function WithSurface(enabled As Boolean) As DRAVOLIOPreviewCard
        DrawSurface = enabled
        Return Me
    End Function

    Public Function WithoutSurface() As DRAVOLIOPreviewCard
        DrawSurface = False
        Return Me
    End Function

    Public Function WithEmptySurface(enabled As Boolean) As DRAVOLIOPreviewCard
        DrawEmptySurface = enabled
        Return Me
    End Function

    Public Function WithToolbar(enabled As Boolean) As DRAVOLIOPreviewCard
        ShowToolbar = enabled
        Return Me
    End Function

    Public Function WithoutToolbar() As DRAVOLIOPreviewCard
        ShowToolbar = False
        Return Me
    End Function

    Public Function WithToolbarOnlyOnHover(enabled As Boolean) As DRAVOLIOPreviewCard
        ShowToolbarOnlyOnHover = enabled
        Return Me
    End Function

    Public Function WithWheelZoom(enabled As Boolean) As DRAVOLIOPreviewCard
        EnableWheelZoom = enabled
        Return Me
    End Function

    Public Function WithZoom(value As Single) As DRAVOLIOPreviewCard
        Zoom = value
        Return Me
    End Function

    ''' <summary>
    ''' MinZoom is applied before MaxZoom, so each setter checks against the old opposite bound. For
    ''' example, from the default range 0.35 to 6, calling WithZoomRange(8, 10) first caps the
    ''' minimum at 6 and then sets the maximum to 10, giving a range of 6 to 10.
    ''' </summary>
    Public Function WithZoomRange(minZoom As Single,
                                  maxZoom As Single) As DRAVOLIOPreviewCard
        Me.MinZoom = minZoom
        Me.MaxZoom = maxZoom
        Return Me
    End Function

    Public Function WithZoomStep(stepValue As Single) As DRAVOLIOPreviewCard
        Me.ZoomStep = stepValue
        Return Me
    End Function

    Public Function ResetView() As DRAVOLIOPreviewCard
        ResetZoom()
        Return Me
    End Function

    Public Function Show() As DRAVOLIOPreviewCard
        Visible = True
        Return Me
    End Function

    Public Function Hide() As DRAVOLIOPreviewCard
        Visible = False
        Return Me
    End Function

    Public Function WithVisible(value As Boolean) As DRAVOLIOPreviewCard
        Visible = value
        Return Me
    End Function

    Public Function OnExpandRequested(handler As EventHandler) As DRAVOLIOPreviewCard
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler ExpandRequested, handler
        Return Me
    End Function

    Public Function OnExpandRequested(handler As Action(Of DRAVOLIOPreviewCard)) As DRAVOLIOPreviewCard
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        ' The lambda wrapper, not the given delegate, is what gets subscribed; it passes this card
        ' to the handler and ignores the event arguments.
        AddHandler ExpandRequested, Sub(sender, e) handler(Me)
        Return Me
    End Function

    Public Function Enable() As DRAVOLIOPreviewCard
        Enabled = True
        Return Me
    End Function

    Public Function Disable() As DRAVOLIOPreviewCard
        Enabled = False
        Return Me
    End Function

    Public Function WithEnabled(value As Boolean) As DRAVOLIOPreviewCard
        Enabled = value
        Return Me
    End Function

    ' ================================================================
    ' Dispose
    ' ================================================================
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The base class is disposed first; the local flag then prevents the card's own resources
        ' from being released twice.
        MyBase.Dispose(disposing)

        If _disposedLocal Then Return
        _disposedLocal = True

        ' The shadow and primitives painters are disposed only on the managed path, while the
        ' bitmap and toolbar are released on both paths. Each call is wrapped so that one failure
        ' does not stop the others.
        If disposing Then
            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End If

        DisposeCurrentBitmap()

        Try
            _toolbar.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try
    End Sub

    ' ================================================================
    ' Private Helpers
    ' ================================================================
    Private Function ShouldDrawToolbar() As Boolean
        ' No toolbar is shown without a bitmap. In hover-only mode, the toolbar also stays visible
        ' while one of its buttons is hovered or pressed, even if the card itself no longer
        ' reports hover.
        If Not _showToolbar Then Return False
        If _bitmap Is Nothing Then Return False
        If _showToolbarOnlyOnHover AndAlso Not _isHovering AndAlso
           _hoverAction = PreviewAction.None AndAlso
           _pressedAction = PreviewAction.None Then
            Return False
        End If
        Return True
    End Function

    Private Function ClampPan(viewR As SKRect,
                              visualW As Single,
                              visualH As Single) As SKPoint
        ' Pan may move the image at most half of the amount by which it overflows the viewport on
        ' that axis. For example, an image 736 pixels wide in a 400 pixel viewport allows pan from
        ' -168 to 168, and an image narrower than the viewport cannot be panned at all.
        Dim limitX As Single = Math.Max(0.0F, (visualW - viewR.Width) * 0.5F)
        Dim limitY As Single = Math.Max(0.0F, (visualH - viewR.Height) * 0.5F)

        ' The clamped values are written back to the fields, so a drag that overshoots is
        ' corrected permanently on the next render.
        _panX = Clamp(_panX, -limitX, limitX)
        _panY = Clamp(_panY, -limitY, limitY)

        Return New SKPoint(_panX, _panY)
    End Function

    Private Function HasVisualContent() As Boolean
        ' A title or subtitle alone is enough to leave the empty state; Render then draws the
        ' shell and the "No image" hint instead of the empty text.
        Return _bitmap IsNot Nothing OrElse
               Not String.IsNullOrEmpty(_title) OrElse
               Not String.IsNullOrEmpty(_subtitle)
    End Function

    Private Sub ResetViewCore()
        _zoom = 1.0F
        _panX = 0.0F
        _panY = 0.0F
        _rotationDeg = 0.0F
    End Sub

    Private Function IsQuarterTurn() As Boolean
        Dim r As Single = NormalizeRotation(_rotationDeg)
        ' The 0.01 tolerance absorbs float error from repeated 90 degree steps. A quarter turn
        ' swaps the image width and height for fitting and pan limits.
        Return Math.Abs(r - 90.0F) < 0.01F OrElse
               Math.Abs(r - 270.0F) < 0.01F
    End Function

    Private Shared Function NormalizeRotation(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        ' Mod on a Single keeps the sign of the dividend, so a negative result is shifted up. For
        ' example, -90 gives -90, which becomes 270.
        Dim r As Single = value Mod 360.0F
        If r < 0.0F Then r += 360.0F
        Return r
    End Function

    Private Shared Function SafePositive(value As Single,
                                         fallbackValue As Single) As Single
        ' Zero, negative, NaN and infinity all give the fallback value, so a zoom bound or step
        ' can never be zero or negative.
        Return If(Single.IsNaN(value) OrElse
                   Single.IsInfinity(value) OrElse
                   value <= 0.0F,
                   fallbackValue,
                   value)
    End Function

    Private Shared Function Clamp(value As Single,
                                  minValue As Single,
                                  maxValue As Single) As Single
        ' Any non-finite input, including positive infinity, goes to the lower bound rather than
        ' the upper one.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return minValue
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function

    Private Sub DisposeCurrentBitmap()
        If _bitmap Is Nothing Then Return
        If _ownsBitmap Then
            Try
                _bitmap.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End If
        _bitmap = Nothing
        _ownsBitmap = False
    End Sub

    ''' <summary>
    ''' Changes the zoom while keeping the image point under ptPx fixed on screen. If there is no
    ''' recorded viewport, or the point lies outside it, zoom changes about the current centre
    ''' through the Zoom setter.
    ''' </summary>
    Private Sub ZoomAtPoint(ptPx As SKPoint,
                            targetZoom As Single)
        Dim oldZ As Single = _zoom
        Dim newZ As Single = Clamp(targetZoom, _minZoom, _maxZoom)
        If Math.Abs(oldZ - newZ) < 0.0001F Then Return

        If oldZ <= 0.0001F OrElse
            _lastViewportBoundsPx.IsEmpty OrElse
            Not _lastViewportBoundsPx.Contains(ptPx.X, ptPx.Y) Then
            Zoom = newZ
            Return
        End If

        Dim cx As Single = _lastViewportBoundsPx.MidX
        Dim cy As Single = _lastViewportBoundsPx.MidY

        ' The point's offset from the image centre scales by the zoom ratio, and pan is solved so
        ' that the point stays put. For example, with the viewport centre at x 100, pointer at
        ' 150, pan 0 and zoom going from 1 to 2, the result is 50 - 50 * 2, so pan becomes -50.
        Dim ratio As Single = newZ / oldZ
        _panX = ptPx.X - cx - (ptPx.X - cx - _panX) * ratio
        _panY = ptPx.Y - cy - (ptPx.Y - cy - _panY) * ratio

        _zoom = newZ
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseWheel(ctx As ThemeContext,
                                         delta As Integer,
                                         ptPx As SKPoint)
        ' Wheel zoom needs an enabled card, the option turned on, a bitmap, a non-zero delta and a
        ' pointer inside the card. Only the sign of delta is used, so one event always counts as
        ' one step whatever its magnitude.
        If Not Enabled Then Return
        If Not _enableWheelZoom Then Return
        If _bitmap Is Nothing Then Return
        If delta = 0 Then Return
        If Not HitTest(ctx, ptPx) Then Return

        Dim dir As Single = If(delta > 0, 1.0F, -1.0F)
        ' With the default step of 0.12, scrolling up multiplies zoom by 1.12 and scrolling down
        ' by 0.88; the result is still clamped to the zoom range in ZoomAtPoint.
        Dim factor As Single = 1.0F + _zoomStep * dir
        If factor <= 0.01F Then factor = 0.01F

        ZoomAtPoint(ptPx, _zoom * factor)
    End Sub

    Protected Overrides Function OnMouseDown(ctx As ThemeContext,
                                              ptPx As SKPoint,
                                              button As Integer) As Boolean
        If Not Enabled Then Return False
        If button <> MouseButtons.Left Then Return False
        If _bitmap Is Nothing Then Return False
        If Not HitTest(ctx, ptPx) Then Return False

        ' The toolbar is checked before the image, so pressing a button never starts a drag. The
        ' action itself waits for the mouse up over the same button.
        Dim hitAction As PreviewAction = _toolbar.HitTest(ptPx)
        If hitAction <> PreviewAction.None Then
            _pressedAction = hitAction
            _isDragging = False
            InvalidateVisual()
            Return True
        End If

        ' A double click anywhere on the image resets zoom, pan and rotation instead of starting a
        ' drag.
        If _doubleClick.IsDoubleClick("preview", ptPx) Then
            ResetZoom()
            Return True
        End If

        ' Any other left press on the image starts a drag and records the starting pan that
        ' OnMouseMove measures against.
        _isDragging = True
        _dragStartPt = ptPx
        _dragStartPanX = _panX
        _dragStartPanY = _panY
        Return True
    End Function

    Protected Overrides Sub OnMouseMove(ctx As ThemeContext,
                                         ptPx As SKPoint)
        If Not Enabled Then Return

        ' Hover state is tracked even without a bitmap, and each change requests a redraw because
        ' hover-only toolbar visibility depends on it.
        Dim h As Boolean = HitTest(ctx, ptPx)
        If h <> _isHovering Then
            _isHovering = h
            InvalidateVisual()
        End If

        Dim newHover As PreviewAction = _toolbar.HitTest(ptPx)
        If newHover <> _hoverAction Then
            _hoverAction = newHover
            InvalidateVisual()
        End If

        If _isDragging AndAlso _bitmap IsNot Nothing Then
            ' Pan follows the pointer one-to-one in pixels; the range is enforced later by
            ' ClampPan during render.
            _panX = _dragStartPanX + (ptPx.X - _dragStartPt.X)
            _panY = _dragStartPanY + (ptPx.Y - _dragStartPt.Y)
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Function OnMouseUp(ctx As ThemeContext,
                                            ptPx As SKPoint,
                                            button As Integer) As Boolean
        If Not Enabled Then Return False

        If button <> MouseButtons.Left Then Return False

        ' A pending toolbar press is always consumed here, but ExecuteAction runs only if the
        ' release lands on the same button. Dragging off the button cancels the action.
        If _pressedAction <> PreviewAction.None Then
            Dim pressed As PreviewAction = _pressedAction
            Dim released As PreviewAction = _toolbar.HitTest(ptPx)
            _pressedAction = PreviewAction.None
            If pressed = released Then ExecuteAction(pressed)
            InvalidateVisual()
            Return True
        End If

        If _isDragging Then
            _isDragging = False
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
        Dim changed As Boolean = False
        ' Leaving the card drops the drag, hover and any pending button press; a redraw is
        ' requested only if one of them was actually set.
        If _isDragging Then
            _isDragging = False
            changed = True
        End If
        If _isHovering Then
            _isHovering = False
            changed = True
        End If
        If _hoverAction <> PreviewAction.None Then
            _hoverAction = PreviewAction.None
            changed = True
        End If
        If _pressedAction <> PreviewAction.None Then
            _pressedAction = PreviewAction.None
            changed = True
        End If
        If changed Then InvalidateVisual()
    End Sub

    ''' <summary>
    ''' A cancelled pointer sequence clears the same state as leaving the card but always requests a
    ''' redraw.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
        _isDragging = False
        _hoverAction = PreviewAction.None
        _pressedAction = PreviewAction.None
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As ThemeContext)
        _isDragging = False
        _hoverAction = PreviewAction.None
        _pressedAction = PreviewAction.None
        InvalidateVisual()
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return True
    End Function

    Private Sub ExecuteAction(act As PreviewAction)
        Select Case act
            Case PreviewAction.RotateLeft
                ' Rotation steps by a quarter turn, and pan returns to centre because the old
                ' offset no longer matches the rotated pan limits.
                _rotationDeg = NormalizeRotation(_rotationDeg - 90.0F)
                _panX = 0.0F
                _panY = 0.0F

            Case PreviewAction.RotateRight
                _rotationDeg = NormalizeRotation(_rotationDeg + 90.0F)
                _panX = 0.0F
                _panY = 0.0F

            Case PreviewAction.ZoomIn
                ' Toolbar zoom uses fixed factors of 1.2 and 0.8 anchored at the viewport centre,
                ' independent of ZoomStep. Before any bitmap frame, the viewport is Empty and
                ' ZoomAtPoint falls back to the plain Zoom setter.
                ZoomAtPoint(New SKPoint(_lastViewportBoundsPx.MidX, _lastViewportBoundsPx.MidY), _zoom * 1.2F)

            Case PreviewAction.ZoomOut
                ZoomAtPoint(New SKPoint(_lastViewportBoundsPx.MidX, _lastViewportBoundsPx.MidY), _zoom * 0.8F)

            Case PreviewAction.Reset
                ResetZoom()

            Case PreviewAction.Expand
                RaiseEvent ExpandRequested(Me, EventArgs.Empty)
        End Select
    End Sub

    ' ================================================================
    ' Render
    ' ================================================================
    Protected Overrides Sub Render(canvas As SKCanvas,
                                    ctx As ThemeContext,
                                    pixelBounds As SKRect)
        ' Nothing is drawn for a missing canvas or context, or for bounds of 1 pixel or less on
        ' either axis.
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        Dim contract As DRAVOLIOResolvedComponentContract = _renderContract
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPreviewCard)(
            NameOf(DRAVOLIOPreviewCard),
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Border).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border)

        ' Without a preview card theme, nothing is drawn and the toolbar is not cleared this
        ' frame.
        Dim t As IPreviewCardTheme = ctx.PreviewCardTheme
        If t Is Nothing Then Return

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

        ' The toolbar is cleared every frame before drawing; when ShouldDrawToolbar returns False,
        ' it stays cleared for this frame.
        _toolbar.Clear()

        ' With no bitmap, title or subtitle, only the empty state is drawn; the surface and
        ' toolbar settings do not apply.
        If Not HasVisualContent() Then
            DrawEmpty(canvas, ctx, t, pixelBounds, dpi, contract)
            Return
        End If

        If _drawSurface Then
            DrawFlatShell(canvas, ctx, t, pixelBounds, dpi, contract)
        End If

        DrawContent(canvas, ctx, t, pixelBounds, dpi, contract)

        ' The toolbar is drawn last so that it sits on top of the image, using the current hover
        ' and press state for its button looks.
        If ShouldDrawToolbar() Then
            _toolbar.Render(canvas, ctx, t, pixelBounds, dpi, contract, _hoverAction, _pressedAction)
        End If
    End Sub

    Private Sub DrawFlatShell(canvas As SKCanvas,
                              ctx As ThemeContext,
                              theme As IPreviewCardTheme,
                              r As SKRect,
                              dpi As Single,
                              contract As DRAVOLIOResolvedComponentContract)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse theme Is Nothing Then Return
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPreviewCard)(
            NameOf(DRAVOLIOPreviewCard),
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Border).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border)

        ' Fills a rounded rectangle with the shell colour, then strokes an outline inset inside
        ' it.
        Dim shellRadiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, r, dpi)

        Using fillP As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = theme.Shell.Fill
        }
            canvas.DrawRoundRect(r, shellRadiusPx, shellRadiusPx, fillP)
        End Using

        ' The inset is half a pixel scaled by DPI, which keeps the stroke inside the fill. At DPI
        ' 2, for example, the inset is 1 pixel and the stroke 2 pixels wide, and the inner radius
        ' is derived from the outer one so that the corners stay concentric.
        Dim insetPx As Single = Math.Max(0.5F, 0.5F * dpi)
        Dim insetR As SKRect = PixelSnap.InsetAll(r, insetPx)
        Using strokeP As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = theme.Shell.Stroke
        }
            Dim insetRadiusPx As Single = CornerRadii.ResolveInsetRadiusPx(shellRadiusPx, insetPx)
            canvas.DrawRoundRect(insetR, insetRadiusPx, insetRadiusPx, strokeP)
        End Using
    End Sub

    Private Sub DrawCardShell(canvas As SKCanvas,
                              ctx As ThemeContext,
                              theme As IPreviewCardTheme,
                              r As SKRect,
                              dpi As Single,
                              contract As DRAVOLIOResolvedComponentContract)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse theme Is Nothing Then Return
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPreviewCard)(
            NameOf(DRAVOLIOPreviewCard),
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Border).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border)

        ' This variant adds a card shadow under the flat shell; in the shown code it is used only
        ' for the empty state when DrawEmptySurface is set.
        _shadow.DrawCardShadow(canvas, r, contract, dpi, ctx.Theme?.Surface, True)
        DrawFlatShell(canvas, ctx, theme, r, dpi, contract)
    End Sub

    Private Sub DrawContent(canvas As SKCanvas,
                            ctx As ThemeContext,
                            theme As IPreviewCardTheme,
                            r As SKRect,
                            dpi As Single,
                            contract As DRAVOLIOResolvedComponentContract)
        ' The padding scales with DPI; at DPI 1.5, for example, the image area is inset by 7.5
        ' pixels on every side.
        Dim pad As Single = 5.0F * dpi
        Dim imageBounds As New SKRect(
            r.Left + pad,
            r.Top + pad,
            r.Right - pad,
            r.Bottom - pad)
        If imageBounds.Width <= 2.0F OrElse imageBounds.Height <= 2.0F Then Return

        If _bitmap IsNot Nothing Then
            DrawBitmapPreview(canvas, ctx, theme, imageBounds, dpi, contract)
            Return
        End If

        DrawNoImageHint(canvas, ctx, theme, imageBounds, dpi)
    End Sub

    Private Sub DrawBitmapPreview(canvas As SKCanvas,
                                  ctx As ThemeContext,
                                  theme As IPreviewCardTheme,
                                  imageBounds As SKRect,
                                  dpi As Single,
                                  contract As DRAVOLIOResolvedComponentContract)
        If _bitmap Is Nothing Then Return
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If _bitmap.Width <= 0 OrElse _bitmap.Height <= 0 Then Return
        If imageBounds.Width <= 2.0F OrElse imageBounds.Height <= 2.0F Then Return

        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPreviewCard)(
            NameOf(DRAVOLIOPreviewCard),
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Border).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border)

        ' This snapped rectangle serves as the clip, the border and the viewport that ZoomAtPoint
        ' anchors to, so those three always agree.
        Dim snappedClipR As SKRect = PixelSnap.SnapRectHalf(imageBounds)
        _lastViewportBoundsPx = snappedClipR

        Dim viewportRadiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, snappedClipR, dpi)

        ' The outer save covers the rounded clip. An early return inside the Try still restores
        ' the canvas through Finally.
        Dim canvasStateSnapshot As Integer = canvas.Save()
        Try
            Using clipP As New SKPath()
                clipP.AddRoundRect(snappedClipR, viewportRadiusPx, viewportRadiusPx)
                canvas.ClipPath(clipP, SKClipOperation.Intersect, True)
            End Using

            Dim bw As Single = _bitmap.Width
            Dim bh As Single = _bitmap.Height

            Dim quarterTurn As Boolean = IsQuarterTurn()
            ' For a quarter turn, the fit uses the swapped size. For example, an 800 by 600 bitmap
            ' in a 400 by 300 area fits at min(368/800, 276/600) = 0.46 upright, but at
            ' min(368/600, 276/800) = 0.345 when rotated 90 degrees.
            Dim visualW As Single = If(quarterTurn, bh, bw)
            Dim visualH As Single = If(quarterTurn, bw, bh)

            Dim fit As Single = 0.92F

            Dim baseScale As Single = Math.Min(
                imageBounds.Width * fit / visualW,
                imageBounds.Height * fit / visualH)

            If baseScale <= 0.0F OrElse
               Single.IsNaN(baseScale) OrElse
               Single.IsInfinity(baseScale) Then Return

            Dim visualScale As Single = baseScale * _zoom
            Dim visualFinalW As Single = visualW * visualScale
            Dim visualFinalH As Single = visualH * visualScale

            ' Pan limits use the visual (rotated) size at the current zoom, and imageBounds rather
            ' than the snapped clip.
            Dim panPt As SKPoint = ClampPan(imageBounds,
                                            visualFinalW,
                                            visualFinalH)

            Dim cx As Single = imageBounds.MidX + panPt.X
            Dim cy As Single = imageBounds.MidY + panPt.Y

            ' The destination rectangle uses the unrotated bitmap size, centred on the panned
            ' centre. Rotating about that same centre then makes its on-screen extent match the
            ' visual width and height used above.
            Dim scaledBmpR As New SKRect(
                cx - bw * visualScale * 0.5F,
                cy - bh * visualScale * 0.5F,
                cx + bw * visualScale * 0.5F,
                cy + bh * visualScale * 0.5F)

            scaledBmpR = PixelSnap.SnapRectHalf(scaledBmpR)

            ' The inner save isolates the rotation so that it is undone before the outer clip is
            ' restored.
            Dim rotationStateSnapshot As Integer = canvas.Save()
            Try
                canvas.Translate(cx, cy)
                canvas.RotateDegrees(_rotationDeg)
                canvas.Translate(-cx, -cy)

                Using imgP As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True
                }
                    ' An image wrapper is created from the bitmap and disposed on every frame.
                    Using skImg As SKImage = SKImage.FromBitmap(_bitmap)
                        If skImg IsNot Nothing Then
                            canvas.DrawImage(skImg,
                                             scaledBmpR,
                                             _imageSampling,
                                             imgP)
                        End If
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(rotationStateSnapshot)
            End Try
        Finally
            canvas.RestoreToCount(canvasStateSnapshot)
        End Try

        ' The border is drawn after both restores, so it is neither clipped nor rotated and always
        ' outlines the viewport exactly.
        Using borderP As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(0.75F, 0.75F * dpi),
            .Color = theme.Viewport.Stroke
        }
            canvas.DrawRoundRect(snappedClipR,
                                 viewportRadiusPx,
                                 viewportRadiusPx,
                                 borderP)
        End Using
    End Sub

    Private Sub DrawEmpty(canvas As SKCanvas,
                          ctx As ThemeContext,
                          theme As IPreviewCardTheme,
                          r As SKRect,
                          dpi As Single,
                          contract As DRAVOLIOResolvedComponentContract)
        ' The empty state gets the shadowed card shell only when DrawEmptySurface is set;
        ' DrawSurface has no effect here.
        If _drawEmptySurface Then
            DrawCardShell(canvas, ctx, theme, r, dpi, contract)
        End If

        ' Setting EmptyText to Nothing or an empty string hides the message, leaving at most the
        ' empty shell.
        If String.IsNullOrEmpty(_emptyText) Then Return

        ' The text area is inset by 10 pixels scaled by DPI and skipped when it collapses to 2
        ' pixels or less.
        Dim pad As Single = 10.0F * dpi
        Dim tr As New SKRect(
            r.Left + pad,
            r.Top + pad,
            r.Right - pad,
            r.Bottom - pad)
        If tr.Width <= 2.0F OrElse tr.Height <= 2.0F Then Return

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            _emptyText,
            tr,
            dpi,
            Typography.TextStyle.Small,
            theme.Text.EmptyText,
            TypographyTextPrimitives.TextAlign.Center)
    End Sub

    Private Sub DrawNoImageHint(canvas As SKCanvas,
                                ctx As ThemeContext,
                                theme As IPreviewCardTheme,
                                r As SKRect,
                                dpi As Single)
        ' Reached when a title or subtitle exists without a bitmap; the fixed hint fills the
        ' padded image area, centred.
        If r.Width <= 2.0F OrElse r.Height <= 2.0F Then Return
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            "No image",
            r,
            dpi,
            Typography.TextStyle.Small,
            theme.Text.EmptyText,
            TypographyTextPrimitives.TextAlign.Center)
    End Sub

End Class
End Namespace
