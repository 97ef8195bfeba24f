' Routes pointer input from the float runtime to the list. Points arrive in surface pixels and are
' shifted into popup-local space using the bounds of the last render. Each point is tested against
' the scrollbar first and the item rows second. Scrollbar handling sets _isOverScrollbar and
' _scrollDragging and clears row hover. Row handling resolves an item index through the
' virtualization coordinator at the current scroll offset. A left press on a row selects it,
' invokes the choose callback and asks the session to close as accepted. The move route reports
' whether anything visible changed. Keyboard, text and IME routes always decline. Until a render
' has stored bounds larger than 1 px, the move, press and wheel routes do nothing.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components.ListPopup

    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        Friend Function HitTestFloat(
        ctx As JalriRexContext,
        boundsPx As SKRect,
        ptPx As SKPoint) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.HitTestFloat

            If _disposed Then Return False
            ' Bounds of 1 px or less in either direction count as not hittable, which matches the
            ' size guards in rendering and the other pointer routes.
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return False

            Return boundsPx.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Sub PointerMoveFloat(
        ctx As JalriRexContext,
        ptPx As SKPoint) Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.PointerMoveFloat

            ' Runs the change-aware logic and discards its result.
            PointerMoveFloatVisualChanged(ctx, ptPx)
        End Sub

        Friend Function PointerMoveFloatVisualChanged(
        ctx As JalriRexContext,
        ptPx As SKPoint) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged

            If _disposed Then Return False
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False

            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(
                ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.DropDownList,
                "DRAVOLIODropDownListFloatContent.PointerMove")

            ' The old values are captured before any handler runs, so the result compares hover
            ' and scrollbar state across the whole move.
            Dim oldHoverIndex As Integer = _hoverIndex
            Dim oldOverScrollbar As Boolean = _isOverScrollbar
            Dim localPt As SKPoint = ToLocalPoint(ptPx)
            Dim scrollInputChanged As Boolean = False

            ' While a drag is active, or while the pointer is over the widened scrollbar, the
            ' scrollbar consumes the move and row hover is not re-resolved.
            If HandleScrollbarMove(localPt, scrollInputChanged) Then
                Return scrollInputChanged OrElse
               oldHoverIndex <> _hoverIndex OrElse
               oldOverScrollbar <> _isOverScrollbar
            End If

            If _isOverScrollbar Then
                _isOverScrollbar = False
            End If

            Dim scrollChanged As Boolean = False
            Try
                ' Over the rows the adapter receives the unprojected point, and a True result from
                ' it counts as a visual change.
                If _scroll IsNot Nothing Then scrollChanged = _scroll.MouseMove(localPt)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "PointerMoveFloatVisualChanged")
            End Try

            UpdateHoverIndex(localPt)

            ' For example, moving from row 3 to row 4 with no scroll change returns True because
            ' _hoverIndex differs. Moving within row 3 returns False, so a repaint can be skipped.
            Return scrollChanged OrElse
           oldHoverIndex <> _hoverIndex OrElse
           oldOverScrollbar <> _isOverScrollbar
        End Function

        Friend Function PointerDownFloat(
        ctx As JalriRexContext,
        ptPx As SKPoint,
        button As MouseButtons) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.PointerDownFloat

            If _disposed Then Return False
            ' With an empty list, a press is not consumed even when it lands inside the popup.
            If ItemCount() <= 0 Then Return False
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False

            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(
                ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.DropDownList,
                "DRAVOLIODropDownListFloatContent.PointerDown")

            ' The input is recorded before the button check, so presses with other buttons are
            ' still counted, but only left presses act on the list.
            If button <> MouseButtons.Left Then Return False

            Dim localPt As SKPoint = ToLocalPoint(ptPx)

            ' The scrollbar is tested before the rows, so wherever its widened hit strip overlaps
            ' the items area, the scrollbar wins.
            If HandleScrollbarMouseDown(localPt) Then
                Return True
            End If

            If HandleItemMouseDown(localPt) Then
                ' HandleItemMouseDown has already updated the selection and run the choose
                ' callback before the session is asked to close.
                RequestCloseAfterChoose()
                Return True
            End If

            ' A left press inside the popup that hits neither the scrollbar nor a row is still
            ' consumed. Outside the bounds, the press returns False.
            Return _lastBounds.Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Function PointerUpFloat(
        ctx As JalriRexContext,
        ptPx As SKPoint,
        button As MouseButtons) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.PointerUpFloat

            If _disposed Then Return False
            If button <> MouseButtons.Left Then Return False

            ' Any left release ends a drag, even outside the popup or when no drag was active, and
            ' the release is always consumed.
            _scrollDragging = False

            Try
                If _scroll IsNot Nothing Then _scroll.MouseUp()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "PointerUpFloat")
            End Try

            Return True
        End Function

        Friend Function PointerWheelFloat(
        ctx As JalriRexContext,
        ptPx As SKPoint,
        delta As Integer) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.PointerWheelFloat

            If _disposed Then Return False
            If ItemCount() <= 0 Then Return False
            ' Without an adapter there is nothing to scroll, so the wheel is not consumed.
            If _scroll Is Nothing Then Return False
            If _lastBounds.Width <= 1.0F OrElse _lastBounds.Height <= 1.0F Then Return False

            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(
                ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.DropDownList,
                "DRAVOLIODropDownListFloatContent.PointerWheel")

            ' A wheel event outside the popup bounds is consumed without scrolling.
            If Not _lastBounds.Contains(ptPx.X, ptPx.Y) Then Return True

            ' The row height is passed to the adapter as the wheel step, floored at 1 px so a zero
            ' or negative height from the layout never reaches it.
            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            Try
                _scroll.MouseWheel(delta, rowH)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "PointerWheelFloat")
                Return True
            End Try

            Return True
        End Function

        Friend Function KeyDownFloat(
        ctx As JalriRexContext,
        keyCode As Keys) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.KeyDownFloat

            ' Declines all keys, which is consistent with AcceptsKeyboardInput returning False.
            Return False
        End Function

        Friend Function KeyUpFloat(
        ctx As JalriRexContext,
        keyCode As Keys) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.KeyUpFloat

            Return False
        End Function

        Friend Function TextInputFloat(
        ctx As JalriRexContext,
        text As String) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.TextInputFloat

            Return False
        End Function

        Friend Function Win32ImeMessageFloat(
        ctx As JalriRexContext,
        hwnd As IntPtr,
        message As Integer,
        wParam As IntPtr,
        lParam As IntPtr) As Boolean _
    Implements ZenleNor.FloatRuntime.IMASFloatRoutedInputContent.Win32ImeMessageFloat

            Return False
        End Function

        ''' <summary>
        ''' Returns True when the scrollbar owns this move, either because a drag is active or
        ''' because the point lies in the widened hit rect. On both True paths, visualChanged is
        ''' assigned. On the False path it is written only when the pointer has just left the
        ''' scrollbar; otherwise the caller's value is kept.
        ''' </summary>
        Private Function HandleScrollbarMove(localPt As SKPoint,
                                          ByRef visualChanged As Boolean) As Boolean
            Dim oldHoverIndex As Integer = _hoverIndex
            Dim oldOverScrollbar As Boolean = _isOverScrollbar
            Dim scrollChanged As Boolean = False
            Dim scrollbarHitRect As SKRect = GetScrollbarHitRect()

            ' During a drag the pointer may leave the track entirely. Projection clamps X into the
            ' track, so the adapter keeps following the pointer's Y.
            If _scrollDragging Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then
                        scrollChanged = _scroll.MouseMove(ProjectScrollbarInputPoint(localPt))
                    End If
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "HandleScrollbarMove")
                End Try

                visualChanged = scrollChanged OrElse
                            oldHoverIndex <> _hoverIndex OrElse
                            oldOverScrollbar <> _isOverScrollbar
                Return True
            End If

            If Not scrollbarHitRect.IsEmpty AndAlso scrollbarHitRect.Contains(localPt.X, localPt.Y) Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then
                        scrollChanged = _scroll.MouseMove(ProjectScrollbarInputPoint(localPt))
                    End If
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "HandleScrollbarMove")
                End Try

                visualChanged = scrollChanged OrElse
                            oldHoverIndex <> _hoverIndex OrElse
                            oldOverScrollbar <> _isOverScrollbar
                Return True
            End If

            ' Leaving the scrollbar counts as a visual change so its hover styling can be
            ' repainted away.
            If _isOverScrollbar Then
                _isOverScrollbar = False
                visualChanged = True
            End If

            Return False
        End Function

        Private Function HandleScrollbarMouseDown(localPt As SKPoint) As Boolean
            ' The row height (floored at 1 px) and the 0.9 factor are passed straight to the
            ' adapter's MouseDown.
            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            Dim trackPressFactor As Single = 0.9F
            Dim scrollbarHitRect As SKRect = GetScrollbarHitRect()

            If Not scrollbarHitRect.IsEmpty AndAlso scrollbarHitRect.Contains(localPt.X, localPt.Y) Then
                _isOverScrollbar = True
                _hoverIndex = -1

                Try
                    If _scroll IsNot Nothing Then
                        ' The drag flag takes the adapter's own result, so a press the adapter
                        ' does not treat as a drag start leaves _scrollDragging False. A press on
                        ' the scrollbar is consumed even when the adapter is missing or throws.
                        _scrollDragging = _scroll.MouseDown(ProjectScrollbarInputPoint(localPt), rowH, trackPressFactor)
                    Else
                        _scrollDragging = False
                    End If
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "HandleScrollbarMouseDown")
                    _scrollDragging = False
                End Try

                Return True
            End If

            ' A press anywhere else resets scrollbar state, so a stale drag flag cannot survive
            ' into row handling.
            _scrollDragging = False
            _isOverScrollbar = False
            Return False
        End Function

        Private Function HandleItemMouseDown(localPt As SKPoint) As Boolean
            If _itemsArea.IsEmpty OrElse Not _itemsArea.Contains(localPt.X, localPt.Y) Then Return False
            If _scroll Is Nothing Then Return False

            Dim clickedIndex As Integer = ResolveVirtualizedHitIndex(localPt)

            ' The resolved index is checked against the live item count, because the
            ' virtualization state was configured for the count seen at the last render.
            If clickedIndex < 0 OrElse clickedIndex >= ItemCount() Then Return False

            ' The selection is stored before the callback, so the callback and the next repaint
            ' agree. If the callback throws, the exception is swallowed and True is still
            ' returned, so the popup still closes.
            _selectedIndex = clickedIndex
            _hoverIndex = -1

            Dim clickedText As String = GetItemTextSafe(_selectedIndex)

            Try
                _onChoose?.Invoke(_selectedIndex, clickedText)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "HandleItemMouseDown")
            End Try

            Return True
        End Function


        ''' <summary>
        ''' Hover is -1 outside the items area or without an adapter. Otherwise it is the
        ''' virtualization result, which may itself be -1.
        ''' </summary>
        Private Sub UpdateHoverIndex(localPt As SKPoint)
            If _itemsArea.IsEmpty OrElse Not _itemsArea.Contains(localPt.X, localPt.Y) Then
                _hoverIndex = -1
                Return
            End If

            If _scroll Is Nothing Then
                _hoverIndex = -1
                Return
            End If
            _hoverIndex = ResolveVirtualizedHitIndex(localPt)
        End Sub

    End Class

End Namespace
