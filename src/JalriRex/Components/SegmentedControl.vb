' Implements a segmented selector with two or more labels, drawn by a separate painter, with hover
' and press tracking and a sliding selection indicator. The owner supplies the host rect and DPI;
' each change recomputes the layout metrics, and Draw passes those metrics, the current indicator
' rect, labels and indices to the painter. Pointer methods return True when visible state changed
' so the owner can repaint, and a selection happens only when the press and release land on the
' same segment. A selection change starts a Stopwatch-timed animation that the owner advances with
' AdvanceAnimation, or through Draw, until it ends.
Imports SkiaSharp
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Rendering
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics

Namespace JalriRex.Components
Friend NotInheritable Class SegmentedControl
    Implements IDisposable
    Implements IMASArchitecturalComponent

    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(SegmentedControl))

#Region "Fields"

    ' Construction
    Private ReadOnly _layout As New SegmentedControlLayout()
    Private ReadOnly _style As New SegmentedControlPainter.Style()
    Private ReadOnly _labels As New List(Of String)()

    Private ReadOnly _primitives As SurfacePrimitivesPainter
    Private ReadOnly _shadow As SurfaceShadowPainter
    Private ReadOnly _painter As SegmentedControlPainter

    ' State
    Private _dpi As Single = 1.0F
    ''' <summary>
    ''' Stays empty until SetHostRect; while empty no metrics exist and Draw does nothing.
    ''' </summary>
    Private _hostRect As SKRect = SKRect.Empty

    ' Cache (computed from layout)
    Private _m As SegmentedControlLayout.Metrics = Nothing
    ''' <summary>
    ''' Kept within the label range by ClampIndex on every write.
    ''' </summary>
    Private _selectedIndex As Integer = 0

    ' Hover/down (pointer) state
    Private _hoverIndex As Integer = -1
    ''' <summary>
    ''' True only while a press that began on a segment has not been released or cancelled.
    ''' </summary>
    Private _down As Boolean
    ''' <summary>
    ''' Segment pressed in the current gesture, or -1 when there is none.
    ''' </summary>
    Private _downIndex As Integer = -1

    ' Animated indicator while animating; restored on complete.
    Private _animActive As Boolean
    Private _animFromIdx As Integer
    Private _animToIdx As Integer
    ''' <summary>
    ''' Raw Stopwatch timestamp; TickToMs turns differences into milliseconds.
    ''' </summary>
    Private _animStartTick As Long
    ''' <summary>
    ''' Default 160 ms; SetAnimationDurationMs keeps later values within 120..400.
    ''' </summary>
    Private _animDurMs As Integer = 160
    ''' <summary>
    ''' Segment whose shape the painter uses for the indicator: the source segment during an
    ''' animation, the target once it ends.
    ''' </summary>
    Private _shapeIndex As Integer = 0

#End Region

#Region "Construction"

    ''' <summary>
    ''' Both painters are required and throw ArgumentNullException when missing; they are shared
    ''' with the SegmentedControlPainter built here.
    ''' </summary>
    Public Sub New(primitives As SurfacePrimitivesPainter,
                   shadow As SurfaceShadowPainter)
        If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
        If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))

        _primitives = primitives
        _shadow = shadow
        ' This instance creates the painter and disposes it in Dispose.
        _painter = New SegmentedControlPainter(_primitives, _shadow)

        ' Default items
        SetItems("Built-in", "My Library")
    End Sub

#End Region

#Region "Items"

    ''' <summary>
    ''' Null labels are dropped, and fewer than two remaining labels replaces the list with the two
    ''' defaults; SetItems("A", Nothing) gives the defaults.
    ''' </summary>
    Public Sub SetItems(ParamArray labels() As String)
        _labels.Clear()

        If labels IsNot Nothing Then
            For Each s In labels
                If s IsNot Nothing Then _labels.Add(s)
            Next
        End If

        If _labels.Count < 2 Then
            _labels.Clear()
            _labels.Add("Built-in")
            _labels.Add("My Library")
        End If

        ' Keeps the selection valid when the list shrinks: index 3 with two new labels becomes 1.
        _selectedIndex = ClampIndex(_selectedIndex)

        ' Cancels any animation and shows the indicator at the selection; no SelectedChanged is
        ' raised even if clamping moved it.
        _shapeIndex = _selectedIndex
        _animActive = False

        Recompute()
    End Sub

    Public ReadOnly Property Items As IReadOnlyList(Of String)
        Get
            ' Exposes the live list, so the contents change after a later SetItems.
            Return _labels
        End Get
    End Property

#End Region

#Region "Selected"

    Public Delegate Sub SelectedChangedHandler(newIndex As Integer)

    Public Event SelectedChanged As SelectedChangedHandler

    Public Property SelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(value As Integer)
            ' Out-of-range values are clamped, so -5 selects segment 0 and nothing happens if the
            ' clamped value equals the current one.
            Dim v = ClampIndex(value)

            If _selectedIndex <> v Then
                Dim fromIdx = _selectedIndex

                _selectedIndex = v
                ' The animation starts from the metrics of the previous layout, and handlers of
                ' SelectedChanged run before Recompute, seeing the new index while the metrics
                ' still hold the old indicator rect.
                StartIndicatorAnim(fromIdx, _selectedIndex)

                RaiseEvent SelectedChanged(_selectedIndex)

                Recompute()
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty label list yields 0.
    ''' </summary>
    Private Function ClampIndex(value As Integer) As Integer
        If _labels.Count <= 0 Then Return 0
        If value < 0 Then Return 0
        If value > _labels.Count - 1 Then Return _labels.Count - 1
        Return value
    End Function

#End Region

#Region "Layout"

    Public ReadOnly Property Style As SegmentedControlPainter.Style
        Get
            Return _style
        End Get
    End Property

    Public ReadOnly Property Layout As SegmentedControlLayout
        Get
            Return _layout
        End Get
    End Property

    Public Sub SetDpi(dpi As Single)
        Dim d As Single = PixelSnap.SafeDpi(dpi)
        ' DPI changes smaller than 0.0001 are ignored, so no recompute happens.
        If Math.Abs(_dpi - d) < 0.0001F Then Return
        _dpi = d

        ' Without a host rect there is nothing to lay out; Draw recomputes later when needed.
        If Not _hostRect.IsEmpty Then Recompute()
    End Sub

    Public Function PreferredHeightPx(baseRowHeightPx As Single) As Single
        Return _layout.PreferredHeightPx(baseRowHeightPx, _dpi)
    End Function

    Public Sub SetHostRect(hostRect As SKRect)
        If hostRect = _hostRect Then Return
        ' Stored snapped to half pixels so layout works from the same grid the painter draws on.
        _hostRect = PixelSnap.SnapRectHalf(hostRect)
        Recompute()
    End Sub

    Private Sub Recompute()
        ' No host rect or no labels clears the metrics, which makes Draw and the hit tests do
        ' nothing.
        If _hostRect.IsEmpty OrElse _labels.Count <= 0 Then
            _m = Nothing
            Return
        End If

        _m = _layout.Compute(_hostRect, _labels.Count, _selectedIndex, _dpi)
    End Sub

#End Region

#Region "Render"

    Friend Sub Draw(canvas As SKCanvas, ctx As ThemeContext)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse _hostRect.IsEmpty Then Exit Sub
        ' Lazily rebuilds metrics that were cleared or never computed.
        If _m Is Nothing Then Recompute()
        If _m Is Nothing Then Exit Sub

        ' Getting the indicator rect can also end a finished animation.
        Dim indicatorRect = GetAnimatedIndicatorRect()
        _painter.Draw(canvas, ctx, _contract, _m, indicatorRect, _labels, _selectedIndex, _shapeIndex, _hoverIndex, _dpi, _style)
    End Sub

#End Region

#Region "Pointer"

    Public Function HitTest(x As Single, y As Single) As Boolean
        ' Hit testing uses the pill snapped the same way as in HitSegmentIndex, so the hit area
        ' matches the per-segment tests.
        If _m Is Nothing OrElse _m.PillR.IsEmpty Then Return False

        Dim rm = SurfaceRing.GetMetrics(_dpi, -1, -1, -1, -1)
        Dim ring = SurfaceRing.SnapBaseRect(_m.PillR, rm)
        If ring.IsEmpty Then Return False
        Return ring.Contains(x, y)
    End Function

    Public Function PointerMove(x As Single, y As Single) As Boolean
        Dim oldHover = _hoverIndex
        _hoverIndex = HitSegmentIndex(x, y)
        ' True when the hovered segment changed, including moving off the control (-1).
        Return oldHover <> _hoverIndex
    End Function

    Public Function PointerLeave() As Boolean
        ' Reports a change only if there was a hover or a press to clear.
        Dim changed = (_hoverIndex <> -1 OrElse _down)
        _hoverIndex = -1
        _down = False
        _downIndex = -1
        Return changed
    End Function

    Public Function PointerDown(x As Single, y As Single) As Boolean
        If _m Is Nothing Then Recompute()
        If _m Is Nothing Then Return False

        Dim idx = HitSegmentIndex(x, y)
        ' A press outside every segment cancels any earlier press state.
        If idx < 0 Then
            Dim changed = (_down OrElse _downIndex <> -1)
            _down = False
            _downIndex = -1
            Return changed
        End If

        ' Unchanged when the same segment is pressed again, so no repaint is requested.
        Dim downChanged = (Not _down OrElse _downIndex <> idx)
        _down = True
        _downIndex = idx
        Return downChanged
    End Function

    Public Function PointerUp(x As Single, y As Single) As Boolean
        ' A release without a matching press is ignored.
        If Not _down Then Return False
        _down = False

        Dim idx = HitSegmentIndex(x, y)
        ' Selects only when the release is over the pressed segment; dragging off cancels, but
        ' True is still returned because the pressed look ends.
        If _downIndex >= 0 AndAlso idx = _downIndex Then
            SelectedIndex = idx
        End If

        _downIndex = -1
        Return True
    End Function

    ''' <summary>
    ''' Returns -1 outside the snapped pill; inside it, the first segment containing the point wins,
    ''' so a shared edge goes to the lower index.
    ''' </summary>
    Private Function HitSegmentIndex(x As Single, y As Single) As Integer
        If _m Is Nothing OrElse _m.Segments Is Nothing OrElse _m.Segments.Length = 0 Then Return -1

        Dim rm = SurfaceRing.GetMetrics(_dpi, -1, -1, -1, -1)
        Dim pill = SurfaceRing.SnapBaseRect(_m.PillR, rm)
        If pill.IsEmpty OrElse Not pill.Contains(x, y) Then Return -1

        For i As Integer = 0 To _m.Segments.Length - 1
            Dim seg = SurfaceRing.SnapBaseRect(_m.Segments(i), rm)
            If seg.Contains(x, y) Then Return i
        Next

        Return -1
    End Function

#End Region

#Region "Indicator animation"

    ''' <summary>
    ''' Advances the active indicator animation by elapsed time. Returns True while the
    ''' animation is still in flight so the owner's animation pump can keep repainting.
    ''' </summary>
    Friend Function AdvanceAnimation() As Boolean
        ' An idle indicator returns False straight away.
        If Not _animActive Then Return False

        Dim elapsedMs = TickToMs(NowTick() - _animStartTick)
        ' At or past the duration the animation ends and the indicator takes the target segment's
        ' shape.
        If elapsedMs >= _animDurMs Then
            _animActive = False
            _shapeIndex = _animToIdx
            Return False
        End If

        Return True
    End Function

    Friend ReadOnly Property IsAnimating As Boolean
        Get
            Return _animActive
        End Get
    End Property

    ''' <summary>
    ''' Sets the indicator animation duration in milliseconds.
    ''' Values are clamped to the range 120..400.
    ''' </summary>
    Friend Sub SetAnimationDurationMs(ms As Integer)
        ' Clamps the value: 50 becomes 120 and 1000 becomes 400. The duration is read on every
        ' frame, so an animation in progress picks up the change.
        Dim v As Integer = ms
        If v < 120 Then v = 120
        If v > 400 Then v = 400
        _animDurMs = v
    End Sub

    ''' <summary>
    ''' Missing metrics or indices outside the segment range skip the animation, and the indicator
    ''' jumps straight to the target.
    ''' </summary>
    Private Sub StartIndicatorAnim(fromIdx As Integer, toIdx As Integer)
        If _m Is Nothing OrElse _m.Segments Is Nothing Then
            _animActive = False
            _shapeIndex = toIdx
            Return
        End If

        If fromIdx < 0 OrElse toIdx < 0 Then
            _animActive = False
            _shapeIndex = toIdx
            Return
        End If

        If fromIdx >= _m.Segments.Length OrElse toIdx >= _m.Segments.Length Then
            _animActive = False
            _shapeIndex = toIdx
            Return
        End If

        _animFromIdx = fromIdx
        _animToIdx = toIdx
        ' The shape stays on the source segment until the animation completes.
        _shapeIndex = fromIdx
        _animStartTick = NowTick()
        _animActive = True
    End Sub

    Private Function GetAnimatedIndicatorRect() As SKRect
        ' With fewer than two segments there is no indicator, and an empty rect is returned.
        If _m Is Nothing OrElse _m.Segments Is Nothing OrElse _m.Segments.Length < 2 Then Return SKRect.Empty
        If Not _animActive Then Return _m.IndicatorR

        Dim elapsed = TickToMs(NowTick() - _animStartTick)
        ' Fraction of the duration elapsed: 80 ms into 160 ms gives t = 0.5.
        Dim t As Single = CSng(elapsed / _animDurMs)

        If t >= 1.0F Then
            _animActive = False
            _shapeIndex = _animToIdx
            Return _m.IndicatorR
        End If

        If t < 0.0F Then t = 0.0F
        ' Eases out, so t = 0.5 gives e = 1 - 0.5^3 = 0.875, most of the travel done early.
        Dim e = EaseOutCubic(t)

        Dim fromSegR = _m.Segments(_animFromIdx)
        Dim toSegR = _m.Segments(_animToIdx)

        ' Left and right edges move separately, so the width changes between segments of different
        ' sizes; moving left from 0 to 100 gives 87.5 at e = 0.875. Top and bottom come from the
        ' final indicator rect.
        Dim x0 = fromSegR.Left + (toSegR.Left - fromSegR.Left) * e
        Dim x1 = fromSegR.Right + (toSegR.Right - fromSegR.Right) * e

        Return New SKRect(x0, _m.IndicatorR.Top, x1, _m.IndicatorR.Bottom)
    End Function

    Private Shared Function EaseOutCubic(t As Single) As Single
        Dim k = 1.0F - t
        Return 1.0F - (k * k * k)
    End Function

#End Region

#Region "Time"

    Private Shared Function NowTick() As Long
        Return System.Diagnostics.Stopwatch.GetTimestamp()
    End Function

    Private Shared Function TickToMs(ticks As Long) As Double
        ' Converts timestamp ticks using the Stopwatch frequency: 1,600,000 ticks at 10,000,000
        ' per second is 160 ms.
        Return ticks * 1000.0 / System.Diagnostics.Stopwatch.Frequency
    End Function

#End Region

#Region "Dispose"

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Errors from disposing the painter go to the exception silencer and do not propagate.
            _painter.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\SegmentedControl\SegmentedControl.vb", 346)
        End Try
    End Sub

#End Region

End Class
End Namespace
