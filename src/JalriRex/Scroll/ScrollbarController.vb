' Turns mouse, wheel and timer input into position changes on a ScrollModel for a vertical
' scrollbar drawn with SkiaSharp. Each handler recomputes geometry through ScrollbarLayout.Compute
' from the host rectangle and heights stored by Update, so Update must run with current sizes
' before input is handled. Pressing an arrow scrolls one row and starts a stopwatch-driven
' auto-repeat that the host advances by calling Tick. Dragging the thumb maps its top edge onto a
' position. The Boolean handlers report a change in position or in hover, press or drag state.
Imports JalriRex.General

Namespace JalriRex.Scroll
Friend NotInheritable Class ScrollbarController

    Private ReadOnly _model As ScrollModel
    Private ReadOnly _metrics As ScrollMetrics
    Private ReadOnly _layout As ScrollbarLayout

    ''' <summary>
    ''' Update snaps these to half pixels, and every input handler and CanScroll reuse them.
    ''' </summary>
    Private _hostRect As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty

    Private _contentHeight As Single
    Private _viewportHeight As Single

    Private _hover As Part = Part.None
    Private _down As Part = Part.None

    Private _dragging As Boolean
    ''' <summary>
    ''' Distance from the pointer to the thumb's top at press time, so the thumb keeps its grip
    ''' point while dragged.
    ''' </summary>
    Private _dragOffsetY As Single

    Private _mouseDown As Boolean
    Private _repeatPart As Part = Part.None
    Private _repeatRowStepPx As Single
    Private ReadOnly _repeatSw As New Stopwatch()

    ''' <summary>
    ''' The first repeat needs 280 ms of holding, and later repeats come at least 45 ms apart.
    ''' </summary>
    Private Const REPEAT_INITIAL_DELAY_MS As Integer = 280
    Private Const REPEAT_INTERVAL_MS As Integer = 45
    ''' <summary>
    ''' A value of -1 marks that no repeat has fired since the stopwatch restarted.
    ''' </summary>
    Private _repeatLastFireMs As Long

    Public Sub New(model As ScrollModel, metrics As ScrollMetrics, layout As ScrollbarLayout)
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
        If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))

        _model = model
        _metrics = metrics
        _layout = layout
    End Sub

    Public Sub Update(hostRect As SkiaSharp.SKRect, contentHeight As Single, viewportHeight As Single)
        _hostRect = PixelSnap.SnapRectHalf(hostRect)
        _contentHeight = Math.Max(0.0F, PixelSnap.SnapHalf(contentHeight))
        _viewportHeight = Math.Max(0.0F, PixelSnap.SnapHalf(viewportHeight))

        ' Scroll availability may change between paints without any hover or
        ' mouse-move event, so stale drag/hover state must be cleared here too.
        If Not CanScroll() Then
            ResetInteraction()
        End If
    End Sub

    Public Function GetState() As State
        Return New State With {
            .HoverPart = _hover,
            .DownPart = _down,
            .Dragging = _dragging
        }
    End Function

    ''' <summary>
    ''' Only a held arrow repeats. The result says whether the position moved on this tick.
    ''' </summary>
    Public Function Tick() As Boolean
        If Not _mouseDown Then Return False
        If _repeatPart <> Part.UpArrow AndAlso _repeatPart <> Part.DownArrow Then Return False
        Return ProcessArrowAutoRepeat()
    End Function

    Public Function MouseMove(pt As SkiaSharp.SKPoint) As Boolean

        Dim oldHover As Part = _hover
        Dim oldPos As Integer = _model.Position

        If Not CanScroll() Then
            _hover = Part.None
            Return oldHover <> _hover
        End If

        ' The hit-test order settles overlaps: arrows win over the thumb, and the thumb wins over
        ' the track.
        Dim g As ScrollbarLayout.Geometry = _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)

        If g.UpRect.Contains(pt) Then
            _hover = Part.UpArrow
        ElseIf g.DownRect.Contains(pt) Then
            _hover = Part.DownArrow
        ElseIf g.ThumbRect.Contains(pt) Then
            _hover = Part.Thumb
        ElseIf g.TrackRect.Contains(pt) Then
            _hover = Part.Track
        Else
            _hover = Part.None
        End If

        If _dragging Then
            ' The thumb top is clamped to the track before mapping. For example, a track at top 20
            ' with height 200 and a 50 px thumb gives travel 150. A thumb top of 95 is then t =
            ' 0.5, so with MaxPosition 700 the position becomes 350.
            Dim thumbY As Single = PixelSnap.SnapHalf(pt.Y - _dragOffsetY)
            Dim travel As Single = g.TrackRect.Height - g.ThumbRect.Height

            ' A thumb that fills the track leaves no travel to divide by, so the position pins to
            ' 0.
            If travel <= 0 Then
                _model.Position = 0
            Else
                If thumbY < g.TrackRect.Top Then thumbY = g.TrackRect.Top
                If thumbY > g.TrackRect.Top + travel Then thumbY = g.TrackRect.Top + travel
                Dim t As Single = Clamp01((thumbY - g.TrackRect.Top) / travel)
                _model.Position = CInt(_model.MaxPosition * t)
            End If

            Return (_model.Position <> oldPos) OrElse (oldHover <> _hover)
        End If

        ' Moving off the held arrow stops auto-repeat, and moving back onto it does not restart
        ' it.
        If _mouseDown Then
            If _repeatPart = Part.UpArrow OrElse _repeatPart = Part.DownArrow Then
                If _repeatPart = Part.UpArrow AndAlso Not g.UpRect.Contains(pt) Then
                    StopAutoRepeat()
                ElseIf _repeatPart = Part.DownArrow AndAlso Not g.DownRect.Contains(pt) Then
                    StopAutoRepeat()
                End If
            End If
        End If

        Return (oldHover <> _hover)

    End Function

    ''' <summary>
    ''' An arrow press scrolls one row at once, using a step snapped to half pixels and at least 1
    ''' px, then starts auto-repeat. A thumb press starts a drag and returns True without moving.
    ''' </summary>
    Public Function MouseDown(pt As SkiaSharp.SKPoint, rowStepPx As Single, pageFactor As Single) As Boolean
        If Not CanScroll() Then Return False

        _mouseDown = True
        _repeatRowStepPx = Math.Max(1.0F, PixelSnap.SnapHalf(rowStepPx))

        Dim oldPos As Integer = _model.Position
        Dim g As ScrollbarLayout.Geometry = _layout.Compute(_hostRect, _contentHeight, _viewportHeight, _model)

        If g.UpRect.Contains(pt) Then
            _down = Part.UpArrow
            _model.ScrollBy(-CInt(_repeatRowStepPx))
            StartAutoRepeat(Part.UpArrow)
            Return True
        End If

        If g.DownRect.Contains(pt) Then
            _down = Part.DownArrow
            _model.ScrollBy(CInt(_repeatRowStepPx))
            StartAutoRepeat(Part.DownArrow)
            Return True
        End If

        If g.ThumbRect.Contains(pt) Then
            _down = Part.Thumb
            StopAutoRepeat()
            _dragging = True
            _dragOffsetY = pt.Y - g.ThumbRect.Top
            Return True
        End If

        StopAutoRepeat()
        _down = Part.None

        ' A track click pages by the viewport height times pageFactor clamped to 0.1..1, toward
        ' the click. For example, viewport 300 and factor 0.9 give 270 px. A click level with the
        ' thumb's edges moves nothing, and no auto-repeat starts.
        If g.TrackRect.Contains(pt) Then
            Dim pf As Single = Math.Max(0.1F, Math.Min(1.0F, pageFactor))
            Dim pageStep As Integer = CInt(_viewportHeight * pf)
            If pt.Y < g.ThumbRect.Top Then
                _model.ScrollBy(-pageStep)
            ElseIf pt.Y > g.ThumbRect.Bottom Then
                _model.ScrollBy(pageStep)
            End If
            Return _model.Position <> oldPos
        End If

        ' A press outside every part is not treated as held.
        _mouseDown = False
        Return False

    End Function

    Public Function MouseUp() As Boolean
        ' True when any press, drag or repeat state was active before being cleared.
        Dim changed As Boolean = _dragging OrElse _mouseDown OrElse _down <> Part.None OrElse _repeatPart <> Part.None
        _dragging = False
        _dragOffsetY = 0.0F
        _mouseDown = False
        _down = Part.None
        StopAutoRepeat()
        Return changed

    End Function

    Public Sub MouseLeave()

        ResetInteraction()

    End Sub

    Public Function MouseWheel(delta As Integer, stepPx As Single) As Boolean
        If Not CanScroll() Then Return False
        If delta = 0 Then Return False
        stepPx = Math.Max(1.0F, PixelSnap.SnapHalf(stepPx))
        ' One notch is 120, so 240 gives 2 lines and -360 gives -3. Small deltas such as 30 still
        ' count as one line by their sign. Positive deltas scroll up: 2 lines at 20 px subtract
        ' 40.
        Dim lines As Integer = If(Math.Abs(delta) >= 120, delta \ 120, Math.Sign(delta))
        If lines = 0 Then Return False
        Dim oldPos As Integer = _model.Position
        Dim d As Integer = CInt((-lines) * stepPx)
        _model.ScrollBy(d)
        Return _model.Position <> oldPos
    End Function

    ''' <summary>
    ''' Scrolls only as far as needed to show the span. A span above the view aligns its top. A span
    ''' below the view aligns its bottom, but never past its top, so a span taller than the viewport
    ''' shows its top. For example, position 100, viewport 300 and span 450..480 give min(180, 450)
    ''' = 180.
    ''' </summary>
    Public Sub EnsureVisible(top As Single, bottom As Single)
        If Not CanScroll() Then
            _model.Position = 0
            Return
        End If

        top = PixelSnap.SnapHalf(top)
        bottom = PixelSnap.SnapHalf(bottom)

        Dim newPos As Single = _model.Position
        If top < newPos Then
            newPos = top
        ElseIf bottom > newPos + _viewportHeight Then
            newPos = Math.Min(bottom - _viewportHeight, top)
        End If

        If newPos < 0.0F Then newPos = 0.0F
        If newPos > _model.MaxPosition Then newPos = _model.MaxPosition

        _model.Position = CInt(newPos)
    End Sub

    ''' <summary>
    ''' Restarting the timer means the immediate step from MouseDown is followed by repeats only
    ''' after the initial delay.
    ''' </summary>
    Private Sub StartAutoRepeat(p As Part)
        _repeatPart = p
        _repeatSw.Restart()
        _repeatLastFireMs = -1
    End Sub

    Private Sub StopAutoRepeat()
        _repeatPart = Part.None
        If _repeatSw.IsRunning Then _repeatSw.Stop()
        _repeatLastFireMs = 0
    End Sub

    Private Function ProcessArrowAutoRepeat() As Boolean
        If _repeatPart <> Part.UpArrow AndAlso _repeatPart <> Part.DownArrow Then Return False
        If Not _mouseDown Then Return False
        If _repeatRowStepPx <= 0.0F Then Return False

        ' If the stopwatch has stopped while an arrow is still held, timing restarts and this tick
        ' does nothing.
        If Not _repeatSw.IsRunning Then
            _repeatSw.Restart()
            _repeatLastFireMs = -1
            Return False
        End If

        Dim nowMs As Long = _repeatSw.ElapsedMilliseconds
        If nowMs < REPEAT_INITIAL_DELAY_MS Then Return False

        ' Backdating the last fire by one interval lets the first repeat fire on the first Tick
        ' after the initial delay, then every 45 ms.
        If _repeatLastFireMs < 0 Then
            _repeatLastFireMs = nowMs - REPEAT_INTERVAL_MS
        End If

        If (nowMs - _repeatLastFireMs) < REPEAT_INTERVAL_MS Then Return False

        Dim oldPos As Integer = _model.Position
        _repeatLastFireMs = nowMs

        Dim d As Integer = If(_repeatPart = Part.UpArrow, -1, 1)
        _model.ScrollBy(d * CInt(_repeatRowStepPx))

        Return _model.Position <> oldPos
    End Function

    ''' <summary>
    ''' Scrolling needs a non-empty host, content taller than a positive viewport, and a positive
    ''' model maximum. When this is False, handlers ignore input and Update clears interaction
    ''' state.
    ''' </summary>
    Private Function CanScroll() As Boolean
        If _hostRect.IsEmpty Then Return False
        If _viewportHeight <= 0.0F OrElse _contentHeight <= _viewportHeight Then Return False
        If _model Is Nothing OrElse _model.MaxPosition <= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Clears hover as well as press and drag state, unlike MouseUp, which leaves hover as it was.
    ''' </summary>
    Private Sub ResetInteraction()
        _dragging = False
        _dragOffsetY = 0.0F
        _mouseDown = False
        _hover = Part.None
        _down = Part.None
        StopAutoRepeat()
    End Sub

    Private Shared Function Clamp01(v As Single) As Single
        If v < 0.0F Then Return 0.0F
        If v > 1.0F Then Return 1.0F
        Return v
    End Function

    Friend Enum Part
        None = 0
        UpArrow
        DownArrow
        Track
        Thumb
    End Enum

    ''' <summary>
    ''' Value-type snapshot that GetState returns, so later input does not change a copy already
    ''' handed out.
    ''' </summary>
    Friend Structure State
        Public HoverPart As Part
        Public DownPart As Part
        Public Dragging As Boolean
    End Structure

End Class
End Namespace
