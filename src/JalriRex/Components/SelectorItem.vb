' Holds a list of NavItem entries and a selected index, and draws them as a card with a title, a
' segmented control and a scrollable chip list, routing mouse input to those parts. Render lays
' out the card, caches the metrics in _lastLayout and decides scroll visibility. The mouse
' handlers hit-test against those cached metrics, so they only match what the latest Render
' produced. Input goes to the segmented control first, then the scroll strip, then the list. State
' changes request a repaint through the optional invalidate callback, and Dispose releases every
' owned part.
Imports SkiaSharp
Imports System.ComponentModel
Imports JalriRex.Theming
Imports JalriRex.Scroll
Imports JalriRex.SkiaScroll
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Text
Imports JalriRex.Diagnostics
Namespace JalriRex.Components
    ''' <summary>
    ''' Selector item composed of <see cref="SelectorItemBackground"/> for the card,
    ''' with hover, press and selection interactions.
    ''' </summary>
    Public NotInheritable Class SelectorItem
        Implements IDisposable

        ''' <summary>
        ''' Glyph category carried by each NavItem, with explicit numeric values.
        ''' </summary>
        Public Enum GlyphKind
            All = 0
            UI = 1
            Files = 2
            Media = 3
            Communication = 4
            Security = 5
            Network = 6
            Devices = 7
            System = 8
            Unsorted = 9
        End Enum
        ' ------------------------------ Events ------------------------------

        ''' <summary>Raised when the selected index changes.</summary>
        Public Event SelectionChanged As EventHandler

        ' ------------------------------ Models ------------------------------

        Public NotInheritable Class NavItem
            Public ReadOnly Property Id As String
            Public ReadOnly Property Label As String
            Public ReadOnly Property Count As Integer
            Public ReadOnly Property Glyph As GlyphKind
            Public ReadOnly Property Accent As SKColor

            ''' <summary>
            ''' Null id and label become empty strings and a negative count becomes 0, so readers
            ''' never see null text or negative counts.
            ''' </summary>
            Public Sub New(id As String,
                           label As String,
                           count As Integer,
                           glyph As GlyphKind,
                           accent As SKColor)
                Me.Id = If(id, "")
                Me.Label = If(label, "")
                Me.Count = Math.Max(0, count)
                Me.Glyph = glyph
                Me.Accent = accent
            End Sub
        End Class

        ' ------------------------------ Data ------------------------------

        Private ReadOnly _items As New List(Of NavItem)
        ''' <summary>
        ''' Returns the live backing list. Changes made through it skip SetItems, so the selection
        ''' is not re-clamped and no repaint is requested.
        ''' </summary>
        Public ReadOnly Property Items As List(Of NavItem)
            Get
                Return _items
            End Get
        End Property


        ''' <summary>
        ''' -1 means no selection; otherwise it stays within 0..Count-1 through ClampIndex.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set
                ' The value is clamped first: with 3 items, setting 7 stores 2 and setting -5
                ' stores -1. SelectionChanged and a repaint happen only when the clamped value
                ' differs from the current one.
                Dim v = ClampIndex(value)
                If v = _selectedIndex Then Return
                _selectedIndex = v
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Replaces the contents and skips null entries. The old selection is kept, clamped into
        ''' the new range, without raising SelectionChanged. Hover and press indexes are reset
        ''' because they may now point at different items.
        ''' </summary>
        Public Sub SetItems(items As IEnumerable(Of NavItem))
            _items.Clear()
            If items IsNot Nothing Then
                For Each it In items
                    If it IsNot Nothing Then
                        _items.Add(it)
                    End If
                Next
            End If
            _selectedIndex = ClampIndex(_selectedIndex)
            _hoverIndex = -1
            _pressedIndex = -1
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' An empty list yields -1 for any input. Negatives yield -1 and values past the end yield
        ''' the last index.
        ''' </summary>
        Private Function ClampIndex(value As Integer) As Integer
            If _items.Count <= 0 Then Return -1
            If value < 0 Then Return -1
            If value >= _items.Count Then Return _items.Count - 1
            Return value
        End Function


        ' ---------------------------- Properties ----------------------------

        Public Property OuterPadding As Single = 12.0F
        ''' <summary>
        ''' Radius is not read in this class.
        ''' </summary>
        Public Property CardRadius As Single = 18.0F
        Public Property ContentPadX As Single = 24.0F

        Public Property TitleText As String = "Categories"

        ''' <summary>
        ''' Row heights in dp are copied into the layout on every Render by ApplyLayoutTuning, so
        ''' changes take effect on the next frame.
        ''' </summary>
        Public Property ChipPreferredRowDp As Single = 42.0F
        Public Property ChipMinRowDp As Single = 36.0F
        Public Property ChipMaxRowDp As Single = 50.0F

        ''' <summary>
        ''' Read-only views of interaction state for code in the same assembly; RenderList is handed
        ''' this instance.
        ''' </summary>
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


        ' --------------------------- Composition ----------------------------

        Private ReadOnly _bg As New SelectorItemBackground() With {.Palette = SelectorItemBackground.CardPaletteType.Default}
        Private ReadOnly _titleSeparator As New TitleSeparator()
        Private ReadOnly _layout As New SelectorItemLayout()
        Private ReadOnly _primitives As New SurfacePrimitivesPainter()
        ''' <summary>
        ''' Built in the constructor and shares _primitives.
        ''' </summary>
        Private ReadOnly _renderer As SelectorItemRenderer
        Private ReadOnly _SegmentedControl As SegmentedControlBox
        Private ReadOnly _invalidate As Action

        ' ----------------------------- State -------------------------------

        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1

        ''' <summary>
        ''' Metrics from the most recent Render. Every hit test and wheel check reads these, not a
        ''' fresh layout.
        ''' </summary>
        Private _lastLayout As SelectorItemLayout.Metrics
        ''' <summary>
        ''' The MinValue point marks the pointer as outside the control. DrawScrollOnTop uses it to
        ''' decide the strip's hover look.
        ''' </summary>
        Private _lastMousePos As New SKPoint(Single.MinValue, Single.MinValue)

        ''' <summary>
        ''' The adapter is created lazily the first time scrolling is needed. _scrollVisible and
        ''' _scrollHostR are reset on every Render, while _needScroll persists between frames to
        ''' give the show/hide hysteresis.
        ''' </summary>
        Private _scroll As SkiaScrollAdapter = Nothing
        Private _scrollVisible As Boolean = False
        Private _scrollHostR As SKRect = SKRect.Empty
        Private _needScroll As Boolean = False

        ''' <summary>
        ''' True between a press inside the segmented control and the next mouse-up; moves are then
        ''' forwarded even outside its rect.
        ''' </summary>
        Private _SegmentedControlCaptured As Boolean = False
        Private _disposed As Boolean = False


        ' --------------------------- Construction ----------------------------

        Public Sub New(Optional invalidate As Action = Nothing)
            ' The invalidate callback may be Nothing. The segmented control gets SafeInvalidate so
            ' its repaint requests go through the same guard.
            _invalidate = invalidate
            _SegmentedControl = New SegmentedControlBox(AddressOf SafeInvalidate)
            _renderer = New SelectorItemRenderer(_primitives)
        End Sub


        Public ReadOnly Property LibrarySegmentedControl As SegmentedControlBox
            Get
                Return _SegmentedControl
            End Get
        End Property


        ''' <summary>
        ''' Does nothing without a callback. Exceptions from the callback are caught and handed to
        ''' DRAVOLIOExceptionSilencer.Swallow, keeping them out of property setters and input
        ''' handlers.
        ''' </summary>
        Private Sub SafeInvalidate()
            If _invalidate Is Nothing Then Return
            Try
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Button codes 0 and 1 both count as a primary press. The segmented and list handlers
        ''' ignore other buttons, while the scroll handler does not check the button.
        ''' </summary>
        Private Shared Function IsLeftButton(button As Integer) As Boolean
            Return button = 0 OrElse button = 1
        End Function

        ''' <summary>
        ''' Returns 0 when the strip is hidden and floors negative adapter offsets at 0.
        ''' </summary>
        Friend Function CurrentScrollOffset() As Single
            If Not _scrollVisible OrElse _scroll Is Nothing Then Return 0.0F
            Return Math.Max(0.0F, _scroll.Offset)
        End Function

        Private Sub ApplyLayoutTuning()
            _layout.PrefRowDp = ChipPreferredRowDp
            _layout.MinRowDp = ChipMinRowDp
            _layout.MaxRowDp = ChipMaxRowDp
        End Sub


        ' -------------------------- Mouse Interaction ----------------------------

        Public Function OnMouseMove(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            ' Each updater is written as Update(...) OrElse any so it runs even after an earlier
            ' one returned True. The result is True if any of them reported a visual change.
            If _disposed OrElse ctx Is Nothing Then Return False
            _lastMousePos = ptPx

            Dim any As Boolean = False
            any = UpdateSegmentedControlPointer(ptPx) OrElse any
            any = UpdateScrollHover(ptPx) OrElse any
            any = UpdateListHover(ptPx) OrElse any
            Return any
        End Function


        ''' <summary>Handles mouse press events (segmented control, scroll, list).</summary>
        Public Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse ctx Is Nothing Then Return False
            _lastMousePos = ptPx

            ' The first handler that consumes the press wins, so a press on the segmented control
            ' or scroll strip never reaches the list.
            If HandleSegmentedControlMouseDown(ptPx, button) Then Return True
            If HandleScrollMouseDown(ptPx) Then Return True
            If HandleListMouseDown(ptPx, button) Then Return True

            ' Mouse down outside of the list: clear any pressed state.
            _pressedIndex = -1
            Return False
        End Function
        ''' <summary>Handles mouse release events (segmented control, scroll, list).</summary>
        Public Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            ' Unlike the other handlers, this one does not check ctx. All three release paths run,
            ' so a capture or press started in any part is ended.
            If _disposed Then Return False

            Dim any As Boolean = False
            any = HandleSegmentedControlMouseUp(ptPx) OrElse any
            any = HandleScrollMouseUp() OrElse any
            any = HandleListMouseUp(ptPx) OrElse any
            Return any
        End Function

        Public Function OnMouseWheel(ctx As ThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
            If _disposed OrElse ctx Is Nothing Then Return False

            If Not _scrollVisible OrElse _scroll Is Nothing Then Return False
            If _lastLayout.ListR.IsEmpty Then Return False
            If Not _lastLayout.ListR.Contains(ptPx.X, ptPx.Y) Then Return False

            ' Scrolls about 90% of one row per wheel step. For example, a stride of 48 px gives
            ' 43.2 px. Only applies when the strip is visible and the pointer is inside ListR.
            Dim [step] As Single = _lastLayout.Stride * 0.9F
            Return _scroll.MouseWheel(delta, [step])
        End Function

        ''' <summary>
        ''' Clears hover, press and the pointer sentinel without requesting a repaint. A captured
        ''' segmented drag is not told to leave, so its pressed state survives until mouse-up.
        ''' </summary>
        Public Sub OnMouseLeave()
            If _disposed Then Return
            _hoverIndex = -1
            _pressedIndex = -1
            _lastMousePos = New SKPoint(Single.MinValue, Single.MinValue)
            If Not _SegmentedControlCaptured Then
                _SegmentedControl.PointerLeave()
            End If
            If _scrollVisible AndAlso _scroll IsNot Nothing Then
                _scroll.MouseLeave()
            End If
        End Sub

        ''' <summary>
        ''' The host rect is refreshed before forwarding because the layout may have moved since the
        ''' last frame. This path always reports False.
        ''' </summary>
        Private Function UpdateSegmentedControlPointer(ptPx As SKPoint) As Boolean
            If _lastLayout.SegmentedControlR.IsEmpty Then Return False

            _SegmentedControl.SetHostRect(_lastLayout.SegmentedControlR)
            If _SegmentedControlCaptured Then
                _SegmentedControl.PointerMove(ptPx.X, ptPx.Y)
                Return False
            End If

            If _lastLayout.SegmentedControlR.Contains(ptPx.X, ptPx.Y) Then
                _SegmentedControl.PointerMove(ptPx.X, ptPx.Y)
            Else
                _SegmentedControl.PointerLeave()
            End If
            Return False
        End Function

        Private Function UpdateScrollHover(ptPx As SKPoint) As Boolean
            If Not _scrollVisible OrElse _scroll Is Nothing Then Return False
            Return _scroll.MouseMove(ptPx)
        End Function

        ''' <summary>
        ''' Over the scroll strip, any chip hover is cleared. Otherwise the hit index becomes the
        ''' hover, except on the selected chip. While a press is pending and the pointer is off the
        ''' pressed chip, every move returns True.
        ''' </summary>
        Private Function UpdateListHover(ptPx As SKPoint) As Boolean
            If _items.Count <= 0 OrElse _lastLayout.ListR.IsEmpty Then Return False

            Dim any As Boolean = False
            If IsPointOverScrollStrip(ptPx) Then
                If _hoverIndex <> -1 Then
                    _hoverIndex = -1
                    any = True
                End If
                Return any
            End If

            Dim idx As Integer = HitListIndex(ptPx)
            ' Ignore hover on the currently selected chip so default visuals are preserved.
            If idx = _selectedIndex Then idx = -1

            If idx <> _hoverIndex Then
                _hoverIndex = idx
                any = True
            End If

            If _pressedIndex <> -1 AndAlso idx <> _pressedIndex Then
                any = True
            End If

            Return any
        End Function

        ''' <summary>
        ''' Ignores non-primary buttons and points outside the control. A hit starts capture so
        ''' later moves and the release go to the control.
        ''' </summary>
        Private Function HandleSegmentedControlMouseDown(ptPx As SKPoint, button As Integer) As Boolean
            If Not IsLeftButton(button) Then Return False
            If _lastLayout.SegmentedControlR.IsEmpty Then Return False

            _SegmentedControl.SetHostRect(_lastLayout.SegmentedControlR)
            If Not _lastLayout.SegmentedControlR.Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If

            _SegmentedControlCaptured = True
            _SegmentedControl.PointerDown(ptPx.X, ptPx.Y)
            Return True
        End Function

        ''' <summary>
        ''' Only presses inside the strip rect reach the adapter, which receives the row stride and
        ''' the same 0.9 factor the wheel uses.
        ''' </summary>
        Private Function HandleScrollMouseDown(ptPx As SKPoint) As Boolean
            If Not _scrollVisible OrElse _scroll Is Nothing Then Return False
            If _scrollHostR.IsEmpty OrElse Not _scrollHostR.Contains(ptPx.X, ptPx.Y) Then Return False

            Return _scroll.MouseDown(ptPx, _lastLayout.Stride, 0.9F)
        End Function

        ''' <summary>
        ''' Only records the pressed chip and repaints. Selection is decided on release by
        ''' HandleListMouseUp.
        ''' </summary>
        Private Function HandleListMouseDown(ptPx As SKPoint, button As Integer) As Boolean
            If Not IsLeftButton(button) Then Return False
            If _items.Count <= 0 OrElse _lastLayout.ListR.IsEmpty Then Return False

            Dim idx As Integer = HitListIndex(ptPx)
            If idx < 0 OrElse idx >= _items.Count Then Return False

            _pressedIndex = idx
            SafeInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' A captured press always gets PointerUp wherever the release happens, and capture ends. A
        ''' release outside the rect also sends PointerLeave to clear hover. An uncaptured release
        ''' inside the rect is forwarded; one outside only sends PointerLeave and returns False.
        ''' </summary>
        Private Function HandleSegmentedControlMouseUp(ptPx As SKPoint) As Boolean
            If _lastLayout.SegmentedControlR.IsEmpty Then Return False

            _SegmentedControl.SetHostRect(_lastLayout.SegmentedControlR)
            If _SegmentedControlCaptured Then
                _SegmentedControl.PointerUp(ptPx.X, ptPx.Y)
                _SegmentedControlCaptured = False
                If Not _lastLayout.SegmentedControlR.Contains(ptPx.X, ptPx.Y) Then
                    _SegmentedControl.PointerLeave()
                End If
                Return True
            End If

            If _lastLayout.SegmentedControlR.Contains(ptPx.X, ptPx.Y) Then
                _SegmentedControl.PointerUp(ptPx.X, ptPx.Y)
                Return True
            End If

            _SegmentedControl.PointerLeave()
            Return False
        End Function

        Private Function HandleScrollMouseUp() As Boolean
            If Not _scrollVisible OrElse _scroll Is Nothing Then Return False
            Return _scroll.MouseUp()
        End Function

        ''' <summary>
        ''' A click selects only when the release lands on the same chip as the press; releasing
        ''' elsewhere cancels it. When a press was pending, the result is True even if cancelled,
        ''' because the pressed look goes away.
        ''' </summary>
        Private Function HandleListMouseUp(ptPx As SKPoint) As Boolean
            If _pressedIndex = -1 Then Return False
            If _items.Count <= 0 OrElse _lastLayout.ListR.IsEmpty Then
                _pressedIndex = -1
                Return True
            End If

            Dim any As Boolean = False
            Dim upIdx As Integer = HitListIndex(ptPx)
            If upIdx = _pressedIndex Then
                ' Setting SelectedIndex will clamp, set and invalidate if changed.
                SelectedIndex = upIdx
                any = True
            End If

            _pressedIndex = -1
            Return True
        End Function
        ''' <summary>
        ''' Hit-testing is delegated to the renderer with the current scroll offset, item count and
        ''' scroll mode. HandleListMouseDown treats results outside 0..Count-1 as a miss.
        ''' </summary>
        Private Function HitListIndex(ptPx As SKPoint) As Integer
            Return _renderer.HitIndex(_lastLayout, ptPx, CurrentScrollOffset(), _items.Count, _needScroll)
        End Function

        Private Function IsPointOverScrollStrip(ptPx As SKPoint) As Boolean
            Return _scrollVisible AndAlso Not _scrollHostR.IsEmpty AndAlso _scrollHostR.Contains(ptPx.X, ptPx.Y)
        End Function
        ' ------------- Title chip row + native segmented + rounded list -------------

        Public Sub Render(canvas As SKCanvas, ctx As ThemeContext, fullBoundsPx As SKRect)
            ' Order matters: background, inner bounds, layout, title and segmented control, then
            ' the list, with the scroll strip drawn last so it sits over the chips.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If fullBoundsPx.IsEmpty OrElse fullBoundsPx.Width <= 1 OrElse fullBoundsPx.Height <= 1 Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim themeObj As IAppTheme = ctx.Theme
            ' Nothing is drawn when the theme has no SelectorItem section.
            If themeObj Is Nothing OrElse themeObj.SelectorItem Is Nothing Then Return

            ApplyLayoutTuning()
            _bg.Draw(ctx, canvas, fullBoundsPx, dpi)

            Dim inner As SKRect = ComputeInnerBounds(fullBoundsPx, dpi)
            If inner.Width <= 1 OrElse inner.Height <= 1 Then Return

            PrepareLayout(inner, dpi)
            DrawTitleAndSegmentedControl(canvas, ctx)

            ' Visibility must be earned again each frame. An empty list or missing ListR leaves
            ' the strip hidden and clears hover and press.
            ResetScrollState()

            If _items.Count <= 0 OrElse _lastLayout.ListR.IsEmpty Then
                _hoverIndex = -1
                _pressedIndex = -1
                Return
            End If

            UpdateScrollNeed(dpi)
            EnsureScrollAdapter(ctx, dpi)

            ' Strip width plus gap are passed to the renderer only while the strip is visible.
            Dim reservedRight As Single = If(_scrollVisible, _lastLayout.ScrollStripW + _lastLayout.ScrollStripGap, 0.0F)
            Dim scrollOffset As Single = If(_scrollVisible, Math.Max(0.0F, _scroll.Offset), 0.0F)

            _renderer.RenderList(canvas, ctx, _lastLayout, Me, scrollOffset, reservedRight, _needScroll)
            DrawScrollOnTop(canvas)
        End Sub


        ''' <summary>
        ''' OuterPadding is in dp, with negatives treated as 0. For example, 12 dp at dpi 1.5 insets
        ''' each side by 18 px before PixelSnap.SnapRectHalf.
        ''' </summary>
        Private Function ComputeInnerBounds(fullBoundsPx As SKRect, dpi As Single) As SKRect
            Dim outer As Single = Math.Max(0.0F, OuterPadding) * dpi
            Dim r As SKRect = fullBoundsPx
            r.Inflate(-outer, -outer)
            Return PixelSnap.SnapRectHalf(r)
        End Function

        ''' <summary>
        ''' The segmented control's height comes from the preferred row in px. For example, 42 dp at
        ''' dpi 2 passes 84 px to PreferredHeightPx.
        ''' </summary>
        Private Sub PrepareLayout(inner As SKRect, dpi As Single)
            Dim prefRowPx As Single = _layout.PrefRowDp * dpi
            Dim segmentedControlH As Single = _SegmentedControl.PreferredHeightPx(prefRowPx)
            _lastLayout = _layout.Compute(inner, dpi, _items.Count, ContentPadX, segmentedControlH)
        End Sub

        ''' <summary>
        ''' The title needs the theme's SelectorItem colors. The segmented control receives dpi and
        ''' host rect before drawing so its later hit tests match.
        ''' </summary>
        Private Sub DrawTitleAndSegmentedControl(canvas As SKCanvas, ctx As ThemeContext)
            If Not _lastLayout.TitleR.IsEmpty Then
                Dim t = ctx.Theme
                If t IsNot Nothing AndAlso t.SelectorItem IsNot Nothing Then
                    Dim title = t.SelectorItem.Title
                    _titleSeparator.DrawTitleWithSeparator(canvas, ctx, _lastLayout.TitleR, PixelSnap.SafeDpi(ctx.Dpi), TitleText, title.TextColor, title.DividerColor, True)
                End If
            End If
            If Not _lastLayout.SegmentedControlR.IsEmpty Then
                _SegmentedControl.SetDpi(PixelSnap.SafeDpi(ctx.Dpi))
                _SegmentedControl.SetHostRect(_lastLayout.SegmentedControlR)
                _SegmentedControl.Draw(canvas, ctx)
            End If
        End Sub

        Private Sub ResetScrollState()
            _scrollVisible = False
            _scrollHostR = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Hysteresis, in px scaled by dpi. At dpi 1 with a 300 px viewport, a hidden strip appears
        ''' once ContentH exceeds 300.9. A shown strip stays until ContentH drops to 298.8 or below,
        ''' which avoids toggling near the threshold.
        ''' </summary>
        Private Sub UpdateScrollNeed(dpi As Single)
            Dim viewportH As Single = _lastLayout.ListR.Height
            Dim hys As Single = 0.9F * dpi

            If _needScroll Then
                Dim hysShow As Single = 1.2F * dpi
                _needScroll = (_lastLayout.ContentH > (viewportH - hysShow))
            Else
                _needScroll = (_lastLayout.ContentH > (viewportH + hys))
            End If
        End Sub

        ''' <summary>
        ''' The strip host runs along the left edge of ListR at ScrollStripW width and full list
        ''' height. A snapped rect 1 px or thinner cancels visibility. The adapter is created once
        ''' through ScrollFactory and afterwards only gets the new theme context. Host rect, dpi and
        ''' content height are pushed every frame.
        ''' </summary>
        Private Sub EnsureScrollAdapter(ctx As ThemeContext, dpi As Single)
            If Not _needScroll Then Return

            _scrollVisible = True
            Dim scrollW As Single = _lastLayout.ScrollStripW
            _scrollHostR = New SKRect(_lastLayout.ListR.Left, _lastLayout.ListR.Top, _lastLayout.ListR.Left + scrollW, _lastLayout.ListR.Bottom)
            _scrollHostR = PixelSnap.SnapRectHalf(_scrollHostR)

            If _scrollHostR.Width <= 1 OrElse _scrollHostR.Height <= 1 Then
                _scrollVisible = False
                _scrollHostR = SKRect.Empty
                Return
            End If

            If _scroll Is Nothing Then
                _scroll = ScrollFactory.Create(ctx, _invalidate, 10.0F, 36.0F)
            Else
                _scroll.UpdateThemeContext(ctx)
            End If
            _scroll.Update(_scrollHostR, dpi, _lastLayout.ContentH)
        End Sub

        ''' <summary>
        ''' Hover is judged from the last pointer position, so the strip's look follows the mouse
        ''' between frames.
        ''' </summary>
        Private Sub DrawScrollOnTop(canvas As SKCanvas)
            If Not _scrollVisible OrElse _scroll Is Nothing Then Return

            Dim intoScroll As Boolean = (
                Not _scrollHostR.IsEmpty AndAlso
                _scrollHostR.Contains(_lastMousePos.X, _lastMousePos.Y))

            _scroll.Draw(canvas, intoScroll)
        End Sub

        ' ------------------------------ Dispose ------------------------------

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Later calls do nothing, and after disposal Render and the input handlers return
            ' early. Each owned part is disposed in its own Try, so a failure in one does not skip
            ' the others.
            If _disposed Then Return
            _disposed = True

            Try
                If _scroll IsNot Nothing Then _scroll.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
            _scroll = Nothing

            Try
                _bg.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _SegmentedControl.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _titleSeparator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class

End Namespace
