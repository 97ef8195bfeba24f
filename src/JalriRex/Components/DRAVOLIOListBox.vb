' Implements a self-drawn, single-selection list of strings on a SkiaSharp canvas. Render paints
' the shadow, the frame surface and the rows, and records the padded rectangle, the content
' rectangle and the row height. The mouse handlers reuse those recorded values to hit-test, so
' what they hit matches the last paint. The scroll adapter and the frame and row painters are
' created lazily on the first render, so the move, down, up and wheel handlers do nothing before
' then. ClearItems and RemoveAt keep the hover, pressed and selected indices in step with the item
' list, and SelectionChanged fires from the SelectedIndex setter, ClearItems and RemoveAt.
Imports System.Collections.Generic
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Components.ListRendering
Imports JalriRex.Components.ListPopup
Imports JalriRex.Rendering
Imports JalriRex.Scroll
Imports JalriRex.SkiaScroll
Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp
Namespace JalriRex.Components
    Public NotInheritable Class DRAVOLIOListBox
        Inherits ControlsBase

        ''' <summary>
        ''' Both contracts are resolved once, when the class is first used, so a contract that
        ''' cannot be resolved fails type initialization rather than a later render. The row
        ''' contract goes to ListRenderEngine.RenderRows, and _contract goes to the radius and
        ''' shadow resolvers.
        ''' </summary>
        Private Shared ReadOnly _rowContract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListRowContract))

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListBox))

        ''' <summary>
        ''' Stored items are never Nothing, because AddItem and AddItems store an empty string in
        ''' place of a null entry.
        ''' </summary>
        Private ReadOnly _items As List(Of String) = New List(Of String)()

        Private _frameSurface As DRAVOLIOFrameSurfacePainter
        Private _rowPainter As ListRowPainter
        Private _scroll As SkiaScrollAdapter
        Private ReadOnly _shadowPainter As SurfaceShadowPainter = New SurfaceShadowPainter()

        ''' <summary>
        ''' For all three indices, -1 means no row, and any other value is a position in _items.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        Private _selectedIndex As Integer = -1

        ''' <summary>
        ''' Row height in pixels, written by Render at each paint and at least 1. Hit tests, wheel
        ''' scrolling and EnsureSelectionVisible read it, so they use the height of the last paint.
        ''' </summary>
        Private _lastRowH As Single = 42.0F
        Private _isOverScrollbar As Boolean = False

        ''' <summary>
        ''' These hold the padded rect and the content rect from the last render and are Empty after
        ''' a reset. While _lastContent is Empty, the mouse handlers skip their scrollbar-column
        ''' check.
        ''' </summary>
        Private _lastHost As SKRect = SKRect.Empty
        Private _lastContent As SKRect = SKRect.Empty

        Public Event SelectionChanged As EventHandler

        ''' <summary>
        ''' Returns the backing list itself as read-only, so callers see later additions and
        ''' removals.
        ''' </summary>
        Public ReadOnly Property Items As IReadOnlyList(Of String)
            Get
                Return _items
            End Get
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                ' Out-of-range values become -1, so with three items, setting 5 clears the
                ' selection. An unchanged value returns before the event, so re-selecting the
                ' current row raises nothing.
                Dim normalizedValue As Integer = NormalizeIndex(value)
                If _selectedIndex = normalizedValue Then Return

                _selectedIndex = normalizedValue
                ' Scrolls the selected row into view before repainting. This does nothing before
                ' the first render, because the scroll adapter does not exist yet.
                EnsureSelectionVisible()
                InvalidateVisual()

                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public ReadOnly Property SelectedItem As String
            Get
                ' With no selection, this returns an empty string rather than Nothing.
                Return If(_selectedIndex >= 0 AndAlso _selectedIndex < _items.Count,
                          If(_items(_selectedIndex), String.Empty),
                          String.Empty)
            End Get
        End Property

        Public ReadOnly Property SelectedText As String
            Get
                Return SelectedItem
            End Get
        End Property

        Public Sub AddItem(text As String)
            _items.Add(If(text, String.Empty))
            InvalidateVisual()
        End Sub

        Public Sub AddItems(items As IEnumerable(Of String))
            If items Is Nothing Then Return

            For Each item In items
                _items.Add(If(item, String.Empty))
            Next

            InvalidateVisual()
        End Sub

        Public Sub ClearItems()
            ' Clears the items together with every interaction index and recorded rectangle, and
            ' cancels any scroll interaction. It then raises SelectionChanged even when nothing
            ' was selected before.
            _items.Clear()
            _hoverIndex = -1
            _pressedIndex = -1
            _selectedIndex = -1
            _isOverScrollbar = False
            _lastHost = SKRect.Empty
            _lastContent = SKRect.Empty

            If _scroll IsNot Nothing Then
                _scroll.CancelInteraction()
            End If

            InvalidateVisual()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' An out-of-range index returns False and leaves everything unchanged.
        ''' </summary>
        Public Function RemoveAt(index As Integer) As Boolean
            If index < 0 OrElse index >= _items.Count Then Return False

            _items.RemoveAt(index)

            ' Indices after the removed row shift down by one, so they keep pointing at the same
            ' item. With the selection on 4, removing 2 moves it to 3 and raises no event. Only
            ' removing the selected row clears the selection and raises SelectionChanged.
            If _selectedIndex = index Then
                _selectedIndex = -1
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            ElseIf _selectedIndex > index Then
                _selectedIndex -= 1
            End If

            If _hoverIndex = index Then
                _hoverIndex = -1
            ElseIf _hoverIndex > index Then
                _hoverIndex -= 1
            End If

            If _pressedIndex = index Then
                _pressedIndex = -1
            ElseIf _pressedIndex > index Then
                _pressedIndex -= 1
            End If

            EnsureSelectionVisible()
            InvalidateVisual()
            Return True
        End Function

        Public Sub SelectFirst()
            ' Both paths go through SelectedIndex, so an event fires only when the selection
            ' actually changes.
            If _items.Count <= 0 Then
                SelectedIndex = -1
                Return
            End If

            SelectedIndex = 0
        End Sub

        Public Sub SelectNone()
            SelectedIndex = -1
        End Sub

        Public Shared Function Create() As DRAVOLIOListBox
            Return New DRAVOLIOListBox()
        End Function

        Public Shared Function [Default]() As DRAVOLIOListBox
            Return Create()
        End Function

        ''' <summary>
        ''' Returns Me so calls can be chained, and the With, Add, Clear, Select and
        ''' OnSelectionChanged helpers below follow the same pattern.
        ''' </summary>
        Public Function SetBounds(bounds As SKRect) As DRAVOLIOListBox
            Me.BoundsLogical = bounds
            Return Me
        End Function

        Public Function WithBounds(bounds As SKRect) As DRAVOLIOListBox
            Return SetBounds(bounds)
        End Function

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOListBox
            ' A negative width or height collapses to zero, so Right is never left of Left. For
            ' example, WithBounds(10, 10, -5, 20) gives a zero-width rect at x 10.
            Me.BoundsLogical = New SKRect(
            x,
            y,
            x + Math.Max(0.0F, width),
            y + Math.Max(0.0F, height))
            Return Me
        End Function

        Public Function WithItems(items As IEnumerable(Of String)) As DRAVOLIOListBox
            ' Replaces the items rather than appending to them, so it always raises
            ' SelectionChanged through ClearItems.
            ClearItems()
            AddItems(items)
            Return Me
        End Function

        Public Function Add(text As String) As DRAVOLIOListBox
            AddItem(text)
            Return Me
        End Function

        Public Function AddRange(items As IEnumerable(Of String)) As DRAVOLIOListBox
            AddItems(items)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOListBox
            ClearItems()
            Return Me
        End Function

        Public Function SelectIndex(index As Integer) As DRAVOLIOListBox
            SelectedIndex = index
            Return Me
        End Function

        Public Function SelectFirstItem() As DRAVOLIOListBox
            SelectFirst()
            Return Me
        End Function

        Public Function ClearSelection() As DRAVOLIOListBox
            SelectNone()
            Return Me
        End Function

        Public Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOListBox
            If handler IsNot Nothing Then
                AddHandler SelectionChanged, handler
            End If

            Return Me
        End Function

        Public Function OnSelectionChanged(action As Action(Of DRAVOLIOListBox, Integer, String)) As DRAVOLIOListBox
            If action Is Nothing Then Return Me

            ' The lambda reads SelectedIndex and SelectedItem when the event fires, so after
            ' ClearItems the action receives -1 and an empty string.
            AddHandler SelectionChanged, Sub(sender, e) action(Me, Me.SelectedIndex, Me.SelectedItem)
            Return Me
        End Function

        Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas, ctx As Theming.ThemeContext, pixelBounds As SkiaSharp.SKRect)
            ' Null inputs and bounds of 1 px or less return before EnsureRenderResources, so no
            ' resources are created and no recorded state changes.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            EnsureRenderResources(ctx)

            Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim theme = ctx.Theme
            If theme Is Nothing Then Return

            Dim surfaceTheme = theme.FrameSurface
            If surfaceTheme Is Nothing Then Return

            Dim ring = General.SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim drawRect = General.SurfaceRing.SnapBaseRect(pixelBounds, ring)
            If drawRect.Width <= 1.0F OrElse drawRect.Height <= 1.0F Then Return

            Dim cornerRadiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, drawRect, dpi)
            cornerRadiusPx = General.PixelSnap.SafeRadius(cornerRadiusPx)

            ' The shadow is drawn first, and only while the control is enabled.
            If Enabled Then
                Dim layeredSpec As SurfaceShadowPainter.LayeredShadowSpec = DRAVOLIOShadowResolver.ResolveLayered(_contract)
                _shadowPainter.DrawLayeredShadow(canvas, drawRect, _contract, dpi, surfaceTheme.ShadowBase, layeredSpec)
            End If

            If _frameSurface IsNot Nothing Then
                _frameSurface.Draw(
                canvas,
                drawRect,
                cornerRadiusPx,
                dpi,
                surfaceTheme,
                JalriRex.Rendering.FrameSurfaceStrength.Level5,
                JalriRex.Rendering.FrameSurfaceStrength.Level5)
            Else
                Using fallbackPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = surfaceTheme.FallbackFill
            }
                    canvas.DrawRoundRect(drawRect, cornerRadiusPx, cornerRadiusPx, fallbackPaint)
                End Using
            End If

            ' An empty list still paints the surface. It then clears the recorded rectangles and
            ' gives the adapter zero content, so the mouse handlers find no rows.
            If _items.Count <= 0 Then
                ResetTransientState(dpi)
                Return
            End If

            ' Row height comes from the Medium icon-size token at the current DPI and is floored
            ' to 1 px before it is stored.
            Dim paddingPx As Single = CollectionTokens.SurfacePaddingPx(dpi)
            Dim rowHPx As Single = CollectionTokens.RowHeightPx(DRAVOLIOListTreeIconSizeMode.Medium, dpi)
            _lastRowH = Math.Max(1.0F, rowHPx)

            Dim innerRect = General.PixelSnap.SnapRectHalf(General.PixelSnap.InsetAll(drawRect, paddingPx))
            If innerRect.Width <= 8.0F OrElse innerRect.Height <= 8.0F Then
                ResetTransientState(dpi)
                Return
            End If

            ' The padded area is split into a row column and a scrollbar rail. The mouse handlers
            ' treat any x at or beyond contentRect.Right as the rail.
            Dim railLayout = ScrollRailPolicy.Build(innerRect, dpi)
            Dim contentRect = railLayout.ContentRect

            _lastHost = innerRect
            _lastContent = contentRect

            ' Content height is the row count times the row height. For example, 10 items at 42 px
            ' give 420 px, which the adapter receives together with innerRect.
            Dim totalHeightPx As Single = Math.Max(0.0F, _lastRowH * _items.Count)
            _scroll.Update(innerRect, dpi, totalHeightPx)

            ' The clip is a rounded rect inset from the snapped surface by the ring-path inset,
            ' which is at least 1 px. Its corner radius is reduced through ResolveInsetRadiusPx,
            ' so the rows and scrollbar are confined inside the ring.
            Dim clipMetrics = General.SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim clipOuterRect = General.SurfaceRing.SnapBaseRect(drawRect, clipMetrics)
            Dim clipOuterRadius As Single = General.PixelSnap.SafeRadius(
            DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, clipOuterRect, dpi))

            Dim ringPath As Single = Math.Max(1.0F, clipMetrics.RingPathInsetPx)
            Dim clipRect = clipOuterRect
            clipRect.Inflate(-ringPath, -ringPath)
            clipRect = General.SurfaceRing.SnapBaseRect(clipRect, clipMetrics)
            Dim insetRadiusPx As Single = General.CornerRadii.ResolveInsetRadiusPx(clipOuterRadius, ringPath)

            ' Save and RestoreToCount bracket the clip so it does not carry over into later
            ' drawing on the canvas.
            Dim saved As Integer = canvas.Save()

            ' When the inset rect is 2 px or less in either direction, clipping is skipped and the
            ' rows draw unclipped.
            If clipRect.Width > 2.0F AndAlso clipRect.Height > 2.0F Then
                Using clipPath As New SkiaSharp.SKPath()
                    clipPath.AddRoundRect(clipRect, insetRadiusPx, insetRadiusPx)
                    canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)
                End Using
            End If

            ' GetItemText supplies each row's text by index, so the engine reads items only
            ' through that bounds-checked callback.
            ListRenderEngine.RenderRows(
            _rowContract,
            canvas,
            ctx,
            _items.Count,
            AddressOf GetItemText,
            contentRect,
            _rowPainter,
            _scroll,
            dpi,
            _lastRowH,
            _hoverIndex,
            _selectedIndex,
            _pressedIndex)

            ' The scrollbar is drawn after the rows and inside the same clip, so it is painted
            ' over them.
            _scroll.Draw(canvas, _isOverScrollbar)
            canvas.RestoreToCount(saved)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            If _scroll Is Nothing Then Return

            Dim changed As Boolean = False

            ' Points at or right of the content edge belong to the rail. Such a point marks the
            ' pointer as over the scrollbar and clears row hover, and a repaint happens only if
            ' one of those flags changed.
            If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right Then
                _scroll.MouseMove(ptPx)

                If Not _isOverScrollbar Then
                    _isOverScrollbar = True
                    changed = True
                End If

                If _hoverIndex <> -1 Then
                    _hoverIndex = -1
                    changed = True
                End If

                If changed Then
                    InvalidateVisual()
                End If

                Return
            End If

            ' Inside the content column, the adapter's MouseMove result decides whether the
            ' pointer is over the bar. When it is, row hover is cleared the same way as in the
            ' rail.
            Dim overBar As Boolean = _scroll.MouseMove(ptPx)
            If _isOverScrollbar <> overBar Then
                _isOverScrollbar = overBar
                changed = True
            End If

            If overBar Then
                If _hoverIndex <> -1 Then
                    _hoverIndex = -1
                    changed = True
                End If

                If changed Then
                    InvalidateVisual()
                End If

                Return
            End If

            ' The hit test uses the same row height that was last painted, so hover lines up with
            ' the drawn rows.
            Dim newHover As Integer = _scroll.HitTestIndex(ptPx, _lastRowH, _items.Count)
            If newHover <> _hoverIndex Then
                _hoverIndex = newHover
                changed = True
            End If

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _scroll Is Nothing Then Return False
            If Not Enabled Then Return False
            ' Only the left button starts a press.
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim rowH As Single = Math.Max(1.0F, _lastRowH)
            Dim holderRatio As Single = 0.9F

            ' A press that the adapter accepts clears the pressed row and returns True. Only a
            ' press the adapter does not take marks a row.
            If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right Then
                If _scroll.MouseDown(ptPx, rowH, holderRatio) Then
                    _pressedIndex = -1
                    InvalidateVisual()
                    Return True
                End If
            End If

            If _scroll.MouseDown(ptPx, rowH, holderRatio) Then
                _pressedIndex = -1
                InvalidateVisual()
                Return True
            End If

            ' The pressed row is only remembered here, and selection waits for OnMouseUp. The
            ' method returns True only when a row was hit.
            _pressedIndex = _scroll.HitTestIndex(ptPx, _lastRowH, _items.Count)
            InvalidateVisual()
            Return _pressedIndex >= 0
        End Function

        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _scroll Is Nothing Then Return False
            If button <> CInt(MouseButtons.Left) Then Return False

            ' MouseUp is called first so that a thumb drag ends wherever the release lands. Its
            ' result is returned whenever the release does not select a row.
            Dim wasDraggingThumb As Boolean = _scroll.MouseUp()

            If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right Then
                _pressedIndex = -1
                InvalidateVisual()
                Return wasDraggingThumb
            End If

            Dim clickedIndex As Integer = _scroll.HitTestIndex(ptPx, _lastRowH, _items.Count)

            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1

            ' A click selects only when press and release hit the same row. For example, pressing
            ' row 2 and releasing over row 4 selects nothing.
            If pressed >= 0 AndAlso clickedIndex = pressed Then
                SelectedIndex = clickedIndex
                InvalidateVisual()
                Return True
            End If

            InvalidateVisual()
            Return wasDraggingThumb
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            If _scroll IsNot Nothing Then
                _scroll.MouseLeave()
            End If

            ' Repaints only when some hover, press or scrollbar state was actually set.
            If _hoverIndex <> -1 OrElse _pressedIndex <> -1 OrElse _isOverScrollbar Then
                _hoverIndex = -1
                _pressedIndex = -1
                _isOverScrollbar = False
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseWheel(ctx As ThemeContext, delta As Integer, ptPx As SKPoint)
            ' Wheel steps use the painted row height. An empty list does not scroll, and a repaint
            ' happens only when the adapter reports a change.
            If _scroll Is Nothing OrElse _items.Count <= 0 Then Return
            Dim rowH As Single = Math.Max(1.0F, _lastRowH)
            If _scroll.MouseWheel(delta, rowH) Then InvalidateVisual()
        End Sub

        Private Sub EnsureRenderResources(ctx As ThemeContext)
            If ctx Is Nothing Then Return

            ' The adapter is created once and then refreshed with each render's theme context. It
            ' receives InvalidateVisual so it can request repaints itself.
            If _scroll Is Nothing Then
                _scroll = ScrollFactory.Create(ctx, AddressOf InvalidateVisual, 10.0F, 36.0F)
            Else
                _scroll.UpdateThemeContext(ctx)
            End If

            If _frameSurface Is Nothing Then _frameSurface = New DRAVOLIOFrameSurfacePainter()
            If _rowPainter Is Nothing Then _rowPainter = New ListRowPainter()
        End Sub

        ''' <summary>
        ''' Maps any out-of-range value to -1, so every input becomes -1 when the list is empty.
        ''' </summary>
        Private Function NormalizeIndex(value As Integer) As Integer
            Return If(value < 0 OrElse value >= _items.Count, -1, value)
        End Function

        ''' <summary>
        ''' Callback for ListRenderEngine. Out-of-range indices yield an empty string instead of
        ''' throwing.
        ''' </summary>
        Private Function GetItemText(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            Return If(_items(index), String.Empty)
        End Function

        Private Sub EnsureSelectionVisible()
            If _scroll Is Nothing OrElse _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return

            Dim rowH As Single = Math.Max(1.0F, _lastRowH)
            ' Gives the row bounds in content coordinates. For example, selection 3 with 42 px
            ' rows spans 126 to 168 px, and the adapter is asked to bring that span into view.
            Dim itemTop As Single = _selectedIndex * rowH
            Dim itemBottom As Single = itemTop + rowH
            _scroll.EnsureVisible(itemTop, itemBottom)
        End Sub

        Private Sub ResetTransientState(dpi As Single)
            dpi = JalriRex.General.PixelSnap.SafeDpi(dpi)
            _hoverIndex = -1
            _pressedIndex = -1
            _isOverScrollbar = False
            _lastHost = SKRect.Empty
            _lastContent = SKRect.Empty

            If _scroll IsNot Nothing Then
                _scroll.Update(SKRect.Empty, dpi, 0.0F)
            End If
        End Sub
        ''' <summary>
        ''' Each resource is disposed in its own Try, so one failing Dispose does not stop the
        ''' others or the base call. Exceptions are passed to DRAVOLIOExceptionSilencer.Swallow.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    _scroll?.Dispose()
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
                End Try
                Try
                    _rowPainter?.Dispose()
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
                End Try
                Try
                    _frameSurface?.Dispose()
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
                End Try
                Try
                    _shadowPainter.Dispose()
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
