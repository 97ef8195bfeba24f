' Holds an ordered list of selector entries with one selected index, draws them as a scrollable
' list over a card background, and turns pointer input into hover, press and selection changes.
' Render has to run before pointer input means anything. It computes the layout metrics, scroll
' strip rectangle and scroll visibility that the mouse handlers later read from _lastLayout,
' _scrollHostR and _scrollVisible. A press marks an item, and a release over that same item makes
' it the selection and raises SelectionChanged. Repaints go through the optional invalidate
' callback, whose exceptions are swallowed, and after Dispose most entry points return without
' acting.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Components

Friend NotInheritable Class SelectorItem
    Implements IDisposable

    ''' <summary>
    ''' Backing list, which _itemsView wraps read-only so that Items reflects later changes while
    ''' callers cannot edit it.
    ''' </summary>
    Private ReadOnly _items As New List(Of DRAVOLIOSelectorItemEntry)
    Private ReadOnly _itemsView As IReadOnlyList(Of DRAVOLIOSelectorItemEntry)
    Friend Event SelectionChanged As EventHandler

    ''' <summary>
    ''' -1 means no selection, and ClampIndex keeps this either -1 or a valid index into _items.
    ''' </summary>
    Private _selectedIndex As Integer = -1
    Private _outerPaddingDip As Single = Values.SelectorItemTokens.OuterPadding
    Private _contentPadXDip As Single = Values.SelectorItemTokens.ContentPaddingX
    Private _chipPreferredRowDip As Single = Values.SelectorItemTokens.PreferredRowHeight
    Private _chipMinRowDip As Single = Values.SelectorItemTokens.MinRowHeight
    Private _chipMaxRowDip As Single = Values.SelectorItemTokens.MaxRowHeight
    Private _surfaceVisible As Boolean = True

    Private ReadOnly _bg As New SelectorItemBackground() With {.Palette = SelectorItemBackground.CardPaletteType.Default}
    Private ReadOnly _layout As New SelectorItemLayout()
    Private ReadOnly _primitives As New Rendering.DRAVOLIOVisualPrimitivesPainter()
    Private ReadOnly _renderer As SelectorItemRenderer

    ''' <summary>
    ''' Optional repaint callback, also handed to the scroll adapter when that adapter is created.
    ''' </summary>
    Private ReadOnly _invalidate As Action

    ''' <summary>
    ''' Hover and press use -1 for none, and both are reset whenever the item list changes.
    ''' </summary>
    Private _hoverIndex As Integer = -1
    Private _pressedIndex As Integer = -1
    ''' <summary>
    ''' Metrics from the most recent Render, which hit-testing, hover and wheel step sizes all read,
    ''' so input follows what was last drawn.
    ''' </summary>
    Private _lastLayout As SelectorItemLayout.Metrics
    ''' <summary>
    ''' Single.MinValue in both coordinates marks "no pointer" and lies outside any real rectangle,
    ''' so the scroll strip is not drawn as hovered.
    ''' </summary>
    Private _lastMousePos As New SKPoint(Single.MinValue, Single.MinValue)

    ''' <summary>
    ''' Created the first time scrolling is needed and kept afterwards, while _scrollVisible and
    ''' _scrollHostR are rebuilt on every render.
    ''' </summary>
    Private _scroll As SkiaScroll.SkiaScrollAdapter = Nothing
    Private _scrollVisible As Boolean = False
    Private _scrollHostR As SKRect = SKRect.Empty
    ''' <summary>
    ''' Kept across renders so UpdateScrollNeed can apply hysteresis against the previous frame.
    ''' </summary>
    Private _needScroll As Boolean = False

    Private _disposed As Boolean

    Friend Sub New(Optional invalidate As Action = Nothing)
        _invalidate = invalidate
        _itemsView = _items.AsReadOnly()
        _renderer = New SelectorItemRenderer(_primitives)
    End Sub

    ' Data API

    Friend ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOSelectorItemEntry)
        Get
            Return _itemsView
        End Get
    End Property

    Friend ReadOnly Property ItemCount As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Friend Property SelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(value As Integer)
            ' The setter clamps the value, and it raises SelectionChanged and repaints only when
            ' the clamped index differs from the current one.
            SetSelectedIndexCore(value, True, True)
        End Set
    End Property

    ''' <summary>
    ''' Replaces the whole list and skips null entries. A blank id, or a duplicate id (compared
    ''' after trimming, ignoring case), throws before _items is touched, so bad input leaves the old
    ''' list intact. The selection keeps its position rather than following its id: with 5 items and
    ''' index 4 selected, a new 3-item list clamps it to 2.
    ''' </summary>
    Friend Sub SetItems(items As IEnumerable(Of DRAVOLIOSelectorItemEntry))
        If _disposed Then Return

        Dim previousSelectedIndex As Integer = _selectedIndex
        Dim previousSelectedId As String = Me.CurrentSelectedId()
        Dim normalizedItems As New List(Of DRAVOLIOSelectorItemEntry)
        Dim usedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If items IsNot Nothing Then
            For Each item As DRAVOLIOSelectorItemEntry In items
                If item Is Nothing Then Continue For
                ValidateUniqueId(usedIds, item.Id)
                normalizedItems.Add(item)
            Next
        End If

        _items.Clear()
        _items.AddRange(normalizedItems)
        _selectedIndex = ClampIndex(_selectedIndex)
        _hoverIndex = -1
        _pressedIndex = -1

        Dim currentSelectedId As String = Me.CurrentSelectedId()
        ' Fires when the index moved or when a different entry now sits at the same index, e.g.
        ' index 0 kept but its id changed from "a" to "b".
        If previousSelectedIndex <> _selectedIndex OrElse
           Not String.Equals(previousSelectedId, currentSelectedId, StringComparison.OrdinalIgnoreCase) Then
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If

        SafeInvalidate()
    End Sub

    Friend Sub AddItem(item As DRAVOLIOSelectorItemEntry)
        If _disposed Then Return
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))

        ' Checks the id against every current id, ignoring case, so adding "A" while "a" exists
        ' throws and leaves the list unchanged.
        EnsureIdNotAlreadyUsed(item.Id)
        _items.Add(item)
        _hoverIndex = -1
        _pressedIndex = -1
        SafeInvalidate()
    End Sub

    Friend Sub ClearItems()
        ' Goes through SetItems, so clearing a list that has a selection raises SelectionChanged.
        SetItems(Nothing)
    End Sub

    ''' <summary>
    ''' Returns True only when the stored index changed, and the two flags let callers suppress the
    ''' event or the repaint.
    ''' </summary>
    Private Function SetSelectedIndexCore(value As Integer, raiseChanged As Boolean, invalidate As Boolean) As Boolean
        Dim clamped As Integer = ClampIndex(value)
        If clamped = _selectedIndex Then Return False

        _selectedIndex = clamped
        If raiseChanged Then
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If

        If invalidate Then
            SafeInvalidate()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Negative values mean no selection, values past the end snap to the last item, and an empty
    ''' list always gives -1; e.g. 7 with 3 items becomes 2.
    ''' </summary>
    Private Function ClampIndex(value As Integer) As Integer
        If _items.Count <= 0 Then Return -1
        If value < 0 Then Return -1
        If value >= _items.Count Then Return _items.Count - 1
        Return value
    End Function

    ''' <summary>
    ''' Returns an empty string whenever the index does not point at a real entry.
    ''' </summary>
    Private Function CurrentSelectedId() As String
        If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return String.Empty
        Dim item As DRAVOLIOSelectorItemEntry = _items(_selectedIndex)
        If item Is Nothing Then Return String.Empty
        Return item.Id
    End Function

    ''' <summary>
    ''' Adds the trimmed id to a set that carries its own comparer, and Add returning False signals
    ''' a duplicate.
    ''' </summary>
    Private Shared Sub ValidateUniqueId(ids As HashSet(Of String), id As String)
        If ids Is Nothing Then Throw New ArgumentNullException(NameOf(ids))

        Dim normalizedId As String = (If(id, String.Empty)).Trim()
        If normalizedId.Length = 0 Then
            Throw New ArgumentException("Selector item id cannot be empty.", NameOf(id))
        End If

        If Not ids.Add(normalizedId) Then
            Throw New ArgumentException("Duplicate selector item id: " & normalizedId, NameOf(id))
        End If
    End Sub

    Private Sub EnsureIdNotAlreadyUsed(id As String)
        ' Rebuilds the id set from the current list on each call, then tests the new id against
        ' it.
        Dim usedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each item As DRAVOLIOSelectorItemEntry In _items
            If item Is Nothing Then Continue For
            ValidateUniqueId(usedIds, item.Id)
        Next

        ValidateUniqueId(usedIds, id)
    End Sub

    ' Layout tuning props

    Friend Property OuterPadding As Single
        Get
            Return _outerPaddingDip
        End Get
        Set(value As Single)
            ' Non-finite values fall back to the default token, and finite ones are clamped into
            ' the token range.
            _outerPaddingDip = NormalizeDip(value, Values.SelectorItemTokens.OuterPaddingMin, Values.SelectorItemTokens.OuterPaddingMax, Values.SelectorItemTokens.OuterPadding)
        End Set
    End Property

    Friend Property ContentPadX As Single
        Get
            Return _contentPadXDip
        End Get
        Set(value As Single)
            _contentPadXDip = NormalizeDip(value, Values.SelectorItemTokens.ContentPaddingXMin, Values.SelectorItemTokens.ContentPaddingXMax, Values.SelectorItemTokens.ContentPaddingX)
        End Set
    End Property

    Friend Property ChipPreferredRowDp As Single
        Get
            Return _chipPreferredRowDip
        End Get
        Set(value As Single)
            _chipPreferredRowDip = NormalizeDip(value, Values.SelectorItemTokens.RowPreferredFloor, Values.SelectorItemTokens.RowHeightCeiling, Values.SelectorItemTokens.PreferredRowHeight)
            ' Each row-height setter reconciles all three values afterwards, so any assignment
            ' order ends in a consistent range.
            NormalizeRowRange()
        End Set
    End Property

    Friend Property ChipMinRowDp As Single
        Get
            Return _chipMinRowDip
        End Get
        Set(value As Single)
            _chipMinRowDip = NormalizeDip(value, Values.SelectorItemTokens.RowHeightFloor, Values.SelectorItemTokens.RowHeightCeiling, Values.SelectorItemTokens.MinRowHeight)
            NormalizeRowRange()
        End Set
    End Property

    Friend Property ChipMaxRowDp As Single
        Get
            Return _chipMaxRowDip
        End Get
        Set(value As Single)
            _chipMaxRowDip = NormalizeDip(value, 28.0F, Values.SelectorItemTokens.RowHeightCeiling, Values.SelectorItemTokens.MaxRowHeight)
            NormalizeRowRange()
        End Set
    End Property

    Friend Property SurfaceVisible As Boolean
        Get
            Return _surfaceVisible
        End Get
        Set(value As Boolean)
            _surfaceVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Min wins over max, and preferred is pulled inside [min, max]; e.g. min 40, max 32, preferred
    ''' 50 ends as max 40 and preferred 40.
    ''' </summary>
    Private Sub NormalizeRowRange()
        If _chipMaxRowDip < _chipMinRowDip Then _chipMaxRowDip = _chipMinRowDip
        If _chipPreferredRowDip < _chipMinRowDip Then
            _chipPreferredRowDip = _chipMinRowDip
        ElseIf _chipPreferredRowDip > _chipMaxRowDip Then
            _chipPreferredRowDip = _chipMaxRowDip
        End If
    End Sub

    ''' <summary>
    ''' NaN is screened first because both comparisons below are false for it and it would pass
    ''' through unchanged, and infinities also take the fallback instead of a bound.
    ''' </summary>
    Private Shared Function NormalizeDip(value As Single, minValue As Single, maxValue As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return fallback
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function

    Friend ReadOnly Property HoverIndex As Integer
        Get
            Return _hoverIndex
        End Get
    End Property

    Friend ReadOnly Property PressedIndex As Integer
        Get
            Return _pressedIndex
        End Get
    End Property

    ' Invalidation

    Private Sub SafeInvalidate()
        ' A missing callback is allowed, and exceptions thrown by it are swallowed as recoverable
        ' so that a failing repaint request does not break input or data updates.
        If _invalidate Is Nothing Then Return
        Try
            _invalidate.Invoke()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
        End Try
    End Sub

    Private Shared Function IsLeftButton(button As Integer) As Boolean
        ' Only button codes 0 and 1 can start a press on an item.
        Return button = 0 OrElse button = 1
    End Function

    Friend Function CurrentScrollOffset() As Single
        ' Returns zero when no strip is shown so a hidden scroller's old offset never shifts
        ' hit-testing, and negative offsets are floored at zero.
        If Not _scrollVisible OrElse _scroll Is Nothing Then Return 0.0F
        Return Math.Max(0.0F, _scroll.Offset)
    End Function

    ''' <summary>
    ''' Copies the row tuning into the layout engine, and Render calls this before computing layout
    ''' so property changes take effect on the next frame.
    ''' </summary>
    Private Sub ApplyLayoutTuning()
        _layout.PrefRowDp = ChipPreferredRowDp
        _layout.MinRowDp = ChipMinRowDp
        _layout.MaxRowDp = ChipMaxRowDp
    End Sub

    ' Interaction

    Friend Function OnMouseMove(ctx As Theming.JalriRexContext, ptPx As SKPoint) As Boolean
        If _disposed OrElse ctx Is Nothing Then Return False
        _lastMousePos = ptPx

        Dim changed As Boolean = False

        ' Both updates always run, and their change flags are combined so the caller knows whether
        ' to repaint.
        changed = UpdateScrollHover(ptPx) OrElse changed
        changed = UpdateListHover(ptPx) OrElse changed

        Return changed
    End Function

    Friend Function OnMouseDown(ctx As Theming.JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If _disposed OrElse ctx Is Nothing Then Return False
        _lastMousePos = ptPx

        ' The scroll strip gets first claim on a press and the list is hit-tested only if the
        ' strip declines, while a press that neither takes clears any pending item press.
        If HandleScrollMouseDown(ptPx) Then Return True
        If HandleListMouseDown(ptPx, button) Then Return True

        _pressedIndex = -1
        Return False
    End Function

    Friend Function OnMouseUp(ctx As Theming.JalriRexContext, ptPx As SKPoint) As Boolean
        If _disposed Then Return False

        Dim changed As Boolean = False

        ' Both run, so a scroller drag and a pending item press are each released.
        changed = HandleScrollMouseUp() OrElse changed
        changed = HandleListMouseUp(ptPx) OrElse changed

        Return changed
    End Function

    Friend Function WantsMouseWheel(ctx As Theming.JalriRexContext, ptPx As SKPoint) As Boolean
        If _disposed OrElse ctx Is Nothing Then Return False
        If Not _scrollVisible OrElse _scroll Is Nothing Then Return False
        ' The wheel is claimed only over the list area, and only while a scroll strip is shown.
        If _lastLayout.ListR.IsEmpty Then Return False
        Return _lastLayout.ListR.Contains(ptPx.X, ptPx.Y)
    End Function

    Friend Function CanHandleMouseWheel(ctx As Theming.JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean
        If Not WantsMouseWheel(ctx, ptPx) Then Return False
        If _scroll Is Nothing Then Return False

        ' One wheel step scrolls by 90% of a row stride, e.g. a stride of 40 px gives a base step
        ' of 36 px.
        Dim baseStep As Single = _lastLayout.Stride * 0.9F
        Return _scroll.CanMouseWheel(delta, baseStep)
    End Function

    Friend Function OnMouseWheel(ctx As Theming.JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean
        If Not CanHandleMouseWheel(ctx, ptPx, delta) Then Return False

        Dim baseStep As Single = _lastLayout.Stride * 0.9F
        Return _scroll.MouseWheel(delta, baseStep)
    End Function

    Friend Function OnMouseLeave() As Boolean
        If _disposed Then Return False

        ' Reports a change when there was hover or press state to clear, or when a visible
        ' scroller was told the pointer left.
        Dim changed As Boolean = (_hoverIndex <> -1) OrElse (_pressedIndex <> -1)
        _hoverIndex = -1
        _pressedIndex = -1
        _lastMousePos = New SKPoint(Single.MinValue, Single.MinValue)

        If _scrollVisible AndAlso _scroll IsNot Nothing Then
            _scroll.MouseLeave()
            changed = True
        End If

        Return changed
    End Function

    Friend Function OnMouseCancel() As Boolean
        If _disposed Then Return False

        Dim changed As Boolean = (_hoverIndex <> -1) OrElse (_pressedIndex <> -1)
        _hoverIndex = -1
        _pressedIndex = -1
        _lastMousePos = New SKPoint(Single.MinValue, Single.MinValue)

        ' Unlike leave, cancel reaches the scroller even while it is hidden, so an interaction
        ' begun before it was hidden still ends.
        If _scroll IsNot Nothing Then
            _scroll.CancelInteraction()
            changed = True
        End If

        Return changed
    End Function

    ' Mouse routing helpers

    Private Function UpdateScrollHover(ptPx As SKPoint) As Boolean
        If Not _scrollVisible OrElse _scroll Is Nothing Then Return False
        Return _scroll.MouseMove(ptPx)
    End Function

    Private Function UpdateListHover(ptPx As SKPoint) As Boolean
        If _items.Count <= 0 OrElse _lastLayout.ListR.IsEmpty Then Return False

        Dim changed As Boolean = False
        ' The strip lies inside the list rectangle, so while the pointer is over it no item counts
        ' as hovered.
        If IsPointOverScrollStrip(ptPx) Then
            If _hoverIndex <> -1 Then
                _hoverIndex = -1
                changed = True
            End If
            Return changed
        End If

        Dim newHover As Integer = HitListIndex(ptPx)
        ' The selected item never shows hover, because hitting it yields -1.
        If newHover = _selectedIndex Then newHover = -1
        If newHover <> _hoverIndex Then
            _hoverIndex = newHover
            changed = True
        End If

        ' While an item is held, moving off it reports a change so the caller repaints, and the
        ' press itself stays pending until mouse up.
        If _pressedIndex <> -1 AndAlso newHover <> _pressedIndex Then
            changed = True
        End If

        Return changed
    End Function

    Private Function HandleScrollMouseDown(ptPx As SKPoint) As Boolean
        If Not _scrollVisible OrElse _scroll Is Nothing Then Return False
        If _scrollHostR.IsEmpty OrElse Not _scrollHostR.Contains(ptPx.X, ptPx.Y) Then Return False
        ' Passes the row stride and the factor 0.9, the same step basis the wheel uses.
        Return _scroll.MouseDown(ptPx, _lastLayout.Stride, 0.9F)
    End Function

    Private Function HandleListMouseDown(ptPx As SKPoint, button As Integer) As Boolean
        If Not IsLeftButton(button) Then Return False
        If _items.Count <= 0 OrElse _lastLayout.ListR.IsEmpty Then Return False

        Dim idx As Integer = HitListIndex(ptPx)
        If idx < 0 OrElse idx >= _items.Count Then Return False
        ' Pressing the already pressed item again is consumed without another repaint.
        If _pressedIndex = idx Then Return True

        _pressedIndex = idx
        SafeInvalidate()
        Return True
    End Function

    Private Function HandleScrollMouseUp() As Boolean
        If Not _scrollVisible OrElse _scroll Is Nothing Then Return False
        Return _scroll.MouseUp()
    End Function

    Private Function HandleListMouseUp(ptPx As SKPoint) As Boolean
        If _pressedIndex = -1 Then Return False

        Dim pressed As Integer = _pressedIndex
        ' The press is cleared before hit-testing, so every release ends it wherever it lands.
        _pressedIndex = -1

        If _items.Count <= 0 OrElse _lastLayout.ListR.IsEmpty Then
            SafeInvalidate()
            Return True
        End If

        Dim idx As Integer = HitListIndex(ptPx)
        Dim selectionChanged As Boolean = False

        ' The selection is made only when the release lands on the item that was pressed, and
        ' releasing elsewhere cancels. Releasing on the already selected item makes
        ' SetSelectedIndexCore return False, so the repaint below still runs.
        If idx = pressed Then
            selectionChanged = SetSelectedIndexCore(idx, True, True)
        End If

        If Not selectionChanged Then SafeInvalidate()
        Return True
    End Function

    Private Function HitListIndex(ptPx As SKPoint) As Integer
        ' When a strip is shown, its width plus gap goes to the renderer, so hit-testing uses the
        ' same horizontal shift that RenderList draws with.
        Dim scrollExtraW As Single = If(_scrollVisible, _lastLayout.ScrollStripW + _lastLayout.ScrollStripGap, 0.0F)
        Return _renderer.HitIndex(_lastLayout, ptPx, CurrentScrollOffset(), _items.Count, _needScroll, scrollExtraW)
    End Function

    Private Function IsPointOverScrollStrip(ptPx As SKPoint) As Boolean
        Return _scrollVisible AndAlso Not _scrollHostR.IsEmpty AndAlso _scrollHostR.Contains(ptPx.X, ptPx.Y)
    End Function

    ' Rendering

    Friend Sub Render(canvas As SKCanvas, ctx As Theming.JalriRexContext, fullBoundsPx As SKRect)
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse fullBoundsPx.IsEmpty Then Return
        If fullBoundsPx.Width <= 1.0F OrElse fullBoundsPx.Height <= 1.0F Then Return

        Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)

        Dim theme As Theming.IMASAppTheme = ctx.Theme
        If theme Is Nothing Then Return
        ' Nothing is drawn unless the theme provides a SelectorItem family.
        If Theming.DRAVOLIOAppThemeContracts.Families(theme).SelectorItem Is Nothing Then Return

        ' Tuning is applied first so the layout computed below sees the current row heights.
        ApplyLayoutTuning()
        If SurfaceVisible Then _bg.Draw(ctx, canvas, fullBoundsPx, dpi)

        Dim inner As SKRect = ComputeInnerBounds(fullBoundsPx, dpi)
        If inner.Width <= 1.0F OrElse inner.Height <= 1.0F Then Return

        PrepareLayout(inner, dpi)
        ' Scroll visibility and the host rect are cleared each frame and rebuilt only when
        ' scrolling is needed, so the strip disappears once the content fits.
        ResetScrollState()

        ' With no items or no list area, the transient pointer state is dropped and only the
        ' background remains.
        If _items.Count <= 0 OrElse _lastLayout.ListR.IsEmpty Then
            _hoverIndex = -1
            _pressedIndex = -1
            Return
        End If

        UpdateScrollNeed(dpi)
        EnsureScrollAdapter(ctx, dpi)

        Dim scrollExtraW As Single = If(_scrollVisible, _lastLayout.ScrollStripW + _lastLayout.ScrollStripGap, 0.0F)
        ' _scrollVisible being True here means EnsureScrollAdapter has just created or updated
        ' _scroll.
        Dim scrollOffset As Single = If(_scrollVisible, Math.Max(0.0F, _scroll.Offset), 0.0F)

        _renderer.RenderList(canvas, ctx, _lastLayout, Me, scrollOffset, scrollExtraW, _needScroll)
        ' Drawn after the list so that the strip paints over the rows.
        DrawScrollOnTop(canvas)
    End Sub

    Private Function ComputeInnerBounds(fullBoundsPx As SKRect, dpi As Single) As SKRect
        ' Padding is scaled by dpi and negative values count as zero; e.g. padding 8 at dpi 1.5
        ' shrinks each side by 12 px.
        Dim outerPx As Single = Math.Max(0.0F, OuterPadding) * dpi
        Dim inner As SKRect = fullBoundsPx
        inner.Inflate(-outerPx, -outerPx)
        Return General.PixelSnap.SnapRectHalf(inner)
    End Function

    Private Sub PrepareLayout(inner As SKRect, dpi As Single)
        _lastLayout = _layout.Compute(inner, dpi, _items.Count, ContentPadX)
    End Sub

    Private Sub ResetScrollState()
        _scrollVisible = False
        _scrollHostR = SKRect.Empty
    End Sub

    Private Sub UpdateScrollNeed(dpi As Single)
        Dim viewportH As Single = _lastLayout.ListR.Height
        ' Hysteresis: scrolling switches on only when content exceeds the viewport by more than
        ' 0.9*dpi px, and switches off only once it fits within the viewport minus 1.2*dpi. With
        ' dpi 1 and a 200 px viewport, it turns on above 200.9 and stays on down to 198.8, so
        ' heights in between keep the previous state.
        Dim hystPx As Single = 0.9F * dpi
        Dim stickPadPx As Single = 1.2F * dpi

        If _needScroll Then
            _needScroll = _lastLayout.ContentH > (viewportH - stickPadPx)
        Else
            _needScroll = _lastLayout.ContentH > (viewportH + hystPx)
        End If
    End Sub

    Private Sub EnsureScrollAdapter(ctx As Theming.JalriRexContext, dpi As Single)
        If Not _needScroll Then Return

        _scrollVisible = True

        Dim stripW As Single = _lastLayout.ScrollStripW
        ' The strip takes a column at the left edge of the list rectangle, running the full list
        ' height.
        _scrollHostR = New SKRect(_lastLayout.ListR.Left, _lastLayout.ListR.Top, _lastLayout.ListR.Left + stripW, _lastLayout.ListR.Bottom)
        _scrollHostR = General.PixelSnap.SnapRectHalf(_scrollHostR)

        ' A strip that is too narrow or too short after snapping is dropped for this frame.
        If _scrollHostR.Width <= 1.0F OrElse _scrollHostR.Height <= 1.0F Then
            _scrollVisible = False
            _scrollHostR = SKRect.Empty
            Return
        End If

        If _scroll Is Nothing Then
            ' Created once with the invalidate callback, and later frames only refresh its theme
            ' context.
            _scroll = Scroll.ScrollFactory.Create(ctx, _invalidate, 10.0F, 36.0F)
        Else
            _scroll.UpdateThemeContext(ctx)
        End If

        ' Receives the current host rect, dpi and content height on every frame that shows it.
        _scroll.Update(_scrollHostR, dpi, _lastLayout.ContentH)
    End Sub

    Private Sub DrawScrollOnTop(canvas As SKCanvas)
        If _scrollVisible AndAlso _scroll IsNot Nothing Then
            ' Hover state comes from the last recorded pointer position.
            Dim hovered As Boolean = (Not _scrollHostR.IsEmpty AndAlso _scrollHostR.Contains(_lastMousePos.X, _lastMousePos.Y))
            _scroll.Draw(canvas, hovered)
        End If
    End Sub

    ' Dispose

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each owned resource is disposed in its own Try, so a failure in one does not skip the
        ' rest, and exceptions go to the dispose-cleanup silencer.
        If _disposed Then Return
        _disposed = True

        Try
            _scroll?.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
        End Try
        ' Cleared so that later calls find no scroller.
        _scroll = Nothing

        Try
            _bg.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
        End Try

        Try
            _primitives.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
        End Try

        Try
            _renderer.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
        End Try
    End Sub

End Class

End Namespace
