' Keeps the labels, selection, hover and press state of a single-choice segment selector and turns
' them into layout metrics and a painted frame. The host rect, DPI and label count feed Recompute,
' which caches SegmentedControlLayout metrics. Draw, HitTest and the pointer methods all read that
' cache and rebuild it lazily when it is missing. Pointer methods return whether visible state
' changed so the owner can decide whether to repaint, and a press selects a segment only when it
' is released over the same segment. A selection change starts a sliding indicator whose progress
' comes in from outside through SetAnimationProgress or CompleteAnimation, because this class has
' no timer of its own.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Rendering
Imports ZenleNor.General
Imports ZenleNor.Diagnostics
Imports ZenleNor.Architecture

Namespace ZenleNor.Components
''' <summary>
''' ============================================================================
'''  SegmentedControl
'''  ----------------------------------------------------------------------------
'''  Single-choice 2..n segment selector.
'''
'''  Responsibilities:
'''   - Owns item labels + selected index
'''   - Owns layout + style (delegates to SegmentedControlLayout/Painter)
'''   - Owns pointer reaction (hover/press/select)
'''  ----------------------------------------------------------------------------
''' </summary>
Friend NotInheritable Class SegmentedControl
    Implements IDisposable,
               IMASArchitecturalComponent

    ' =========================================================================
    '  EVENTS
    ' =========================================================================
    Friend Delegate Sub SelectedChangedHandler(newIndex As Integer)

    ''' <summary>
    ''' Raised from SetItems when clamping moves the selection, and from the SelectedIndex setter on
    ''' each real change. It is not raised when the value stays the same.
    ''' </summary>
    Friend Event SelectedChanged As SelectedChangedHandler

    ' =========================================================================
    '  CONTRACTS / CORE PAINTER
    ' =========================================================================
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(SegmentedControl))

    ''' <summary>
    ''' Layout changes take effect only at the next Recompute, while the style object is handed to
    ''' the painter on each Draw.
    ''' </summary>
    Private ReadOnly _layout As New SegmentedControlLayout()
    Private ReadOnly _style As New SegmentedControlPainter.Style()
    Private ReadOnly _labels As New List(Of String)()

    ' Delegate painting to SegmentedControlPainter
    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
    Private ReadOnly _shadow As DRAVOLIOShadowPainter
    ''' <summary>
    ''' This class creates the painter and disposes it in Dispose. The primitives and shadow
    ''' painters come from the caller, and this class never disposes them.
    ''' </summary>
    Private ReadOnly _painter As SegmentedControlPainter

    Private _dpi As Single = 1.0F
    Private _hostRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' Cached layout for the current host rect, label count, selection and DPI. It stays Nothing
    ''' while the host rect is empty.
    ''' </summary>
    Private _metrics As SegmentedControlLayout.Metrics = Nothing

    ' =========================================================================
    '  STATE (selection / hover / press)
    ' =========================================================================
    Private _selectedIndex As Integer = 0
    ''' <summary>
    ''' -1 means no segment is hovered; any other value indexes the segment rectangles.
    ''' </summary>
    Private _hoverIndex As Integer = -1
    Private _down As Boolean
    ''' <summary>
    ''' The segment index captured at PointerDown, or -1. PointerUp selects only when the release
    ''' lands on this same index.
    ''' </summary>
    Private _downIndex As Integer = -1
    Private _disposed As Boolean

    ' =========================================================================
    '  INDICATOR ANIMATION STATE (segment sliding)
    '  - Animates pill segment between segments using interpolation.
    ' =========================================================================
    Private _animActive As Boolean
    Private _animFromIdx As Integer
    Private _animToIdx As Integer
    ''' <summary>
    ''' 1 means the indicator rests on its target, and 0 is the old segment's position at the start
    ''' of a glide.
    ''' </summary>
    Private _animProgress As Single = 1.0F

    ' Shape morphing index:
    ' Keep the indicator shape on the old segment during glide,
    ' then switch to the destination shape on final frame.
    Private _shapeIndex As Integer = 0

    ' =========================================================================
    '  CONSTRUCTION / CLEAN-UP
    ' =========================================================================
    Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter,
                   shadow As DRAVOLIOShadowPainter)

        If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
        If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))

        Me._primitives = primitives
        Me._shadow = shadow
        ' SetItems runs after the painter exists. With the host rect still empty, its Recompute
        ' just leaves the metrics as Nothing.
        Me._painter = New SegmentedControlPainter(Me._primitives, Me._shadow)

        ' Defaults: Built-in / My Library
        SetItems("Built-in", "My Library")

    End Sub

    ' =========================================================================
    '  PUBLIC API - ITEMS / SELECTION
    ' =========================================================================
    Friend Sub SetItems(ParamArray labels() As String)

        ' Labels are trimmed and blank ones are dropped. If fewer than two survive, the list is
        ' replaced by the two defaults, so the control always holds at least two items. Example:
        ' SetItems("A", " ", Nothing) keeps only "A" and then falls back to the defaults.
        If _disposed Then Return

        Dim old As Integer = _selectedIndex

        _labels.Clear()

        If labels IsNot Nothing Then
            For Each s As String In labels
                Dim t As String = If(s, String.Empty).Trim()
                If t.Length > 0 Then _labels.Add(t)
            Next
        End If

        If _labels.Count < 2 Then
            _labels.Clear()
            _labels.Add("Built-in")
            _labels.Add("My Library")
        End If

        ' The old index is kept while it still fits. Example: with five items and index 4,
        ' shrinking to three items clamps the index to 2 and raises SelectedChanged below.
        _selectedIndex = ClampIndex(_selectedIndex)

        ' Reset animation + shape when item list changes
        _shapeIndex = _selectedIndex
        _animActive = False
        _animProgress = 1.0F

        Recompute()

        If old <> _selectedIndex Then
            RaiseEvent SelectedChanged(_selectedIndex)
        End If

    End Sub

    ''' <summary>
    ''' Returns the internal list itself as a read-only view, so a reference held by a caller
    ''' reflects any later SetItems.
    ''' </summary>
    Friend ReadOnly Property Items As IReadOnlyList(Of String)
        Get
            Return _labels
        End Get
    End Property

    Friend Property SelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(value As Integer)

            If _disposed Then Return

            ' Out-of-range values are clamped rather than rejected: -3 selects 0, and 99 with
            ' three items selects 2.
            Dim v As Integer = ClampIndex(value)
            If _selectedIndex = v Then Return

            Dim fromIdx As Integer = _selectedIndex
            Dim toIdx As Integer = v

            ' The glide starts against the metrics of the previous layout, which has the same
            ' segment count, so both indexes address existing segment rectangles.
            _selectedIndex = v

            ' Start pill-glide segment animation
            StartIndicatorAnim(fromIdx, toIdx)

            ' If no animation could start (animActive=False),
            ' ensure shape follows final segment immediately.
            If Not _animActive Then
                _shapeIndex = _selectedIndex
            End If

            ' The event fires before Recompute. Handlers see the new index while _metrics still holds
            ' the layout for the previous selection.
            RaiseEvent SelectedChanged(_selectedIndex)
            Recompute()

        End Set
    End Property

    ''' <summary>
    ''' Returns 0 for an empty list. Otherwise the result lies in the range 0 to Count - 1.
    ''' </summary>
    Private Function ClampIndex(value As Integer) As Integer
        If _labels.Count <= 0 Then Return 0
        If value < 0 Then Return 0
        If value > _labels.Count - 1 Then Return _labels.Count - 1
        Return value
    End Function

    ' =========================================================================
    '  PUBLIC API - STYLE / LAYOUT HOOKS
    ' =========================================================================
    Friend ReadOnly Property Style As SegmentedControlPainter.Style
        Get
            Return _style
        End Get
    End Property

    Friend ReadOnly Property Layout As SegmentedControlLayout
        Get
            Return _layout
        End Get
    End Property

    ' =========================================================================
    '  LAYOUT / METRICS
    ' =========================================================================
    Friend Sub SetDpi(dpi As Single)

        If _disposed Then Return
        ' Changes to the normalized DPI below 0.0001 are ignored, so repeated calls with the same
        ' DPI skip Recompute. Metrics are rebuilt only once a host rect exists.
        Dim d As Single = PixelSnap.SafeDpi(dpi)
        If Math.Abs(Me._dpi - d) < 0.0001F Then Return

        Me._dpi = d
        If Not Me._hostRect.IsEmpty Then Recompute()

    End Sub

    ''' <summary>
    ''' Uses the current DPI, so SetDpi should run before the owner asks for a height.
    ''' </summary>
    Friend Function PreferredHeightPx(baseRowHeightPx As Single) As Single

        If _disposed Then Return 0F
        Return Me._layout.PreferredHeightPx(baseRowHeightPx, Me._dpi)

    End Function

    ''' <summary>
    ''' The host rect drives both layout and hit testing. An empty rect leaves the metrics as
    ''' Nothing, which turns off drawing and pointer hits.
    ''' </summary>
    Friend Sub SetHostRect(hostRect As SKRect)
        If _disposed Then Return

        If hostRect = Me._hostRect Then Return

        Me._hostRect = PixelSnap.SnapRectHalf(hostRect)
        Recompute()

    End Sub

    Private Sub Recompute()

        ' An empty host rect or an empty label list clears the cache, and every reader treats
        ' Nothing as nothing to draw or hit.
        If Me._hostRect.IsEmpty OrElse Me._labels.Count <= 0 Then
            Me._metrics = Nothing
            Return
        End If

        Me._metrics = Me._layout.Compute(Me._hostRect,
                                   Me._labels.Count,
                                   Me._selectedIndex,
                                   Me._dpi)
    End Sub

    ' =========================================================================
    '  DRAW
    ' =========================================================================
    Friend Sub Draw(canvas As SKCanvas,
                    ctx As JalriRexContext)

        ' Recompute is retried here in case the host rect arrived after the last change. The
        ' painter receives both the selected index and the shape index so it can keep the
        ' indicator shape on the old segment while the pill glides.
        If _disposed Then Return
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If Me._hostRect.IsEmpty Then Return

        If Me._metrics Is Nothing Then Recompute()
        If Me._metrics Is Nothing Then Return

        ' ---------------------------------------------------------------------
        ' Indicator geometry (pill should glide between segments)
        ' ---------------------------------------------------------------------
        Dim indicatorRectLogical As SKRect = GetAnimatedIndicatorRect()

        ' Draw segmented chrome + the glide pill animation driven by state
        Me._painter.Draw(canvas,
                     ctx,
                     _contract,
                     Me._metrics,
                     indicatorRectLogical,
                     Me._labels,
                     Me._selectedIndex,
                     Me._shapeIndex,
                     Me._hoverIndex,
                     Me._dpi,
                     Me._style)

    End Sub

    ' =========================================================================
    '  HIT TEST
    ' =========================================================================
    Friend Function HitTest(x As Single, y As Single) As Boolean

        ' Tests the whole snapped pill rather than single segments. A point in a gap between
        ' segments still returns True here, even though HitSegmentIndex finds no segment there.
        If _disposed Then Return False
        If Me._metrics Is Nothing Then Recompute()

        If Me._metrics Is Nothing OrElse Me._metrics.PillR.IsEmpty Then Return False

        Dim InteractionMetrics As DRAVOLIOSurfaceInteractionRing.Metrics =
            DRAVOLIOSurfaceInteractionRing.GetMetrics(Me._dpi, -1.0F, -1.0F, -1.0F, -1.0F)

        Dim r As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(Me._metrics.PillR, InteractionMetrics)
        If r.IsEmpty Then Return False

        Return r.Contains(x, y)
    End Function

    ' =========================================================================
    '  POINTER
    ' =========================================================================
    Friend Function PointerMove(x As Single, y As Single) As Boolean

        ' Returns True only when the hovered index changes. Example: moving from segment 1 into a
        ' gap (-1) returns True, while moving within segment 1 returns False.
        If _disposed Then Return False
        If Me._metrics Is Nothing Then Recompute()

        Dim h As Integer = Me._hoverIndex
        Me._hoverIndex = HitSegmentIndex(x, y)
        Return h <> Me._hoverIndex

    End Function

    Friend Function PointerLeave() As Boolean
        If _disposed Then Return False

        ' Leaving clears both hover and any pending press, so a press dragged outside and released
        ' there never selects.
        Dim changed As Boolean = (Me._hoverIndex <> -1) OrElse Me._down
        Me._hoverIndex = -1
        Me._down = False
        Me._downIndex = -1
        Return changed
    End Function

    Friend Function PointerDown(x As Single, y As Single) As Boolean
        If _disposed Then Return False

        If Me._metrics Is Nothing Then Recompute()
        If Me._metrics Is Nothing Then Return False

        ' A press outside every segment cancels a previous press instead of starting a new one.
        Dim hit As Integer = HitSegmentIndex(x, y)
        If hit < 0 Then
            Dim changed As Boolean = Me._down OrElse Me._downIndex <> -1
            Me._down = False
            Me._downIndex = -1
            Return changed
        End If

        ' Reports a change when a press starts or when the pressed segment differs from the
        ' captured one.
        Dim posChanged As Boolean = (Not Me._down) OrElse (Me._downIndex <> hit)
        Me._down = True
        Me._downIndex = hit
        Return posChanged

    End Function

    Friend Function PointerUp(x As Single, y As Single) As Boolean

        If _disposed Then Return False

        ' No active press -> nothing to release
        If Not _down Then Return False

        ' We are no longer pressed (mouse already up by now)
        _down = False

        ' A release on another segment or outside the pill selects nothing but still ends the
        ' press.
        Dim up As Integer = HitSegmentIndex(x, y)

        ' Determine whether release is valid for any candidate index
        Dim isReleaseValid As Boolean = False
        Dim targetIdx As Integer = -1

        If _downIndex >= 0 Then
            ' Press started on a segment -> only that segment can be valid selection
            If up = _downIndex Then
                isReleaseValid = True
                targetIdx = _downIndex
            End If
        End If

        ' Final action:
        If isReleaseValid AndAlso targetIdx >= 0 Then
            ' Selection goes through the property setter, so clamping, the indicator glide and
            ' SelectedChanged all behave as for programmatic selection. Releasing on the segment
            ' that is already selected changes nothing there.
            Me.SelectedIndex = targetIdx
        End If

        ' Always clear captured press state after release
        _downIndex = -1

        Return True

    End Function

    ''' <summary>
    ''' Rejects points outside the snapped pill first, then returns the first segment, in index
    ''' order, whose snapped rect contains the point.
    ''' </summary>
    Private Function HitSegmentIndex(x As Single, y As Single) As Integer

        If _metrics Is Nothing OrElse _metrics.Segments Is Nothing OrElse _metrics.Segments.Length = 0 Then Return -1

        Dim InteractionMetrics As DRAVOLIOSurfaceInteractionRing.Metrics =
            DRAVOLIOSurfaceInteractionRing.GetMetrics(Me._dpi, -1.0F, -1.0F, -1.0F, -1.0F)

        Dim pill As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(Me._metrics.PillR, InteractionMetrics)
        If pill.IsEmpty OrElse Not pill.Contains(x, y) Then Return -1

        For i As Integer = 0 To _metrics.Segments.Length - 1
            Dim r As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(_metrics.Segments(i), InteractionMetrics)
            If r.Contains(x, y) Then Return i
        Next

        Return -1

    End Function

    ' =========================================================================
    '  INDICATOR ANIMATION HELPERS
    ' =========================================================================
    Friend Function SetAnimationProgress(progress As Single) As Boolean

        ' Returns True while the glide is still running and False once it has ended or when it was
        ' not running, so the caller knows when to stop sending frames. NaN and infinity count as
        ' 0, and values of 0.999 or more snap to the end frame. Example: 0.5 is stored and returns
        ' True, while 0.9995 ends the glide and moves the shape to the destination.
        If _disposed OrElse Not _animActive Then Return False

        Dim clamped As Single = Clamp01(progress)

        ' Snap to end frame
        If clamped >= 0.999F Then
            _animProgress = 1.0F
            _animActive = False

            ' ✅ Final morph step: switch shape to destination exactly at end
            _shapeIndex = _animToIdx

            Return False
        End If

        _animProgress = clamped
        Return True

    End Function

    ''' <summary>
    ''' Ends the glide at the destination at once. It does nothing when no glide is running.
    ''' </summary>
    Friend Sub CompleteAnimation()

        If _disposed OrElse Not _animActive Then Return

        _animProgress = 1.0F
        _animActive = False

        ' ✅ Keep shape aligned even if completion is triggered externally
        _shapeIndex = _animToIdx

    End Sub

    Friend ReadOnly Property IsAnimating As Boolean
        Get
            Return _animActive
        End Get
    End Property

    ''' <summary>
    ''' NaN and infinity map to 0, and every other value is limited to the range 0 to 1.
    ''' </summary>
    Private Shared Function Clamp01(value As Single) As Single

        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        If value < 0.0F Then Return 0.0F
        If value > 1.0F Then Return 1.0F
        Return value

    End Function

    ''' <summary>
    ''' A glide starts only when metrics exist and both indexes fall within the current segment
    ''' count. In every other case the shape jumps straight to the clamped target, and the setter's
    ''' Not _animActive branch keeps it there.
    ''' </summary>
    Private Sub StartIndicatorAnim(fromIdx As Integer, toIdx As Integer)

        If _metrics Is Nothing OrElse _metrics.Segments Is Nothing Then
            _animActive = False
            _shapeIndex = ClampIndex(toIdx)
            Return
        End If

        If fromIdx < 0 OrElse toIdx < 0 Then
            _animActive = False
            _shapeIndex = ClampIndex(toIdx)
            Return
        End If

        If fromIdx >= _metrics.Segments.Length OrElse toIdx >= _metrics.Segments.Length Then
            _animActive = False
            _shapeIndex = ClampIndex(toIdx)
            Return
        End If

        _animFromIdx = fromIdx
        _animToIdx = toIdx

        ' ✅ Shape does NOT move during motion: it stays on old segment
        _shapeIndex = fromIdx

        ' Start from old position.
        _animProgress = 0F

        ' The owner is expected to drive the progress from 0 to 1, since nothing in this class
        ' advances it.
        _animActive = True
    End Sub

    ''' <summary>
    ''' Interpolates only the horizontal edges: left and right move linearly from the old segment
    ''' toward the new one, while top and bottom come from the final indicator rect. Example:
    ''' gliding from 10..50 to 50..90 at t = 0.25 gives 20..60.
    ''' </summary>
    Private Function GetAnimatedIndicatorRect() As SKRect

        If _metrics Is Nothing OrElse _metrics.Segments Is Nothing OrElse _metrics.Segments.Length < 2 Then
            Return SKRect.Empty
        End If

        If Not _animActive Then Return _metrics.IndicatorR

        Dim t As Single = Clamp01(_animProgress)
        ' Reaching full progress here also ends the glide and updates the shape, so drawing alone
        ' can finish it even if CompleteAnimation is never called.
        If t >= 1.0F Then
            _animActive = False
            _shapeIndex = _animToIdx
            Return _metrics.IndicatorR
        End If

        Dim fromSeg As SKRect = _metrics.Segments(_animFromIdx)
        Dim toSeg As SKRect = _metrics.Segments(_animToIdx)

        Dim left As Single = fromSeg.Left + ((toSeg.Left - fromSeg.Left) * t)
        Dim right As Single = fromSeg.Right + ((toSeg.Right - fromSeg.Right) * t)

        Return New SKRect(left,
                          _metrics.IndicatorR.Top,
                          right,
                          _metrics.IndicatorR.Bottom)
    End Function

    ' =========================================================================
    '  DISPOSE
    ' =========================================================================
    Public Sub Dispose() Implements IDisposable.Dispose

        ' Only the painter created by this class is disposed. Any exception it throws is swallowed
        ' so disposal always completes, and later calls return at once through the _disposed
        ' checks.
        If _disposed Then Return
        _disposed = True

        Try
            _painter.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

    End Sub

End Class
End Namespace
