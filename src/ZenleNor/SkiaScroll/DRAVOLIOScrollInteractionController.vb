Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.SkiaScroll

    ''' <summary>
    ''' Thin interaction state tracker for a scroll-bearing control.
    ''' Owns hover and drag flags; drives the adapter for hit-testing and command dispatch.
    ''' Does not own geometry, metrics, or rendering concerns.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOScrollInteractionController

        Private _isHover As Boolean = False
        Private _isDragging As Boolean = False

        Friend ReadOnly Property IsHover As Boolean
            Get
                Return _isHover
            End Get
        End Property

        Friend ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        ''' <summary>
        ''' Processes a mouse-move in pixel space. Sets hover when the cursor is inside
        ''' the rail rect or during an active thumb drag. Forwards the move to the
        ''' adapter for drag-pump updates. Clears hover when the cursor exits a
        ''' previously hovered rail.
        ''' </summary>
        Friend Function HandleMove(scroll As SkiaScrollAdapter,
                                   railRectPx As SKRect, ptPx As SKPoint) As Boolean
            If scroll Is Nothing Then Return False
            ' A rail 1 px wide or narrower never hovers. While dragging, every move is forwarded
            ' wherever the cursor is, so the thumb follows it.
            If (railRectPx.Width > 1 AndAlso railRectPx.Contains(ptPx.X, ptPx.Y)) OrElse _isDragging Then
                _isHover = True
                scroll.MouseMove(ptPx)
                Return True
            End If
            ' Clearing hover also returns False. Only moves over the rail or during a drag report
            ' True.
            If _isHover Then
                _isHover = False
                Return False
            End If
            Return False
        End Function

        ''' <summary>
        ''' Processes a left-button press inside the rail rect. Forwards the press to
        ''' the adapter, then latches drag state and hover.
        ''' Returns True when the press was absorbed (rail hit).
        ''' </summary>
        Friend Function HandleMouseDown(scroll As SkiaScrollAdapter,
                                        railRectPx As SKRect, ptPx As SKPoint,
                                        stepPx As Single, friction As Single) As Boolean
            If scroll Is Nothing Then Return False
            If railRectPx.Width <= 1 OrElse railRectPx.Height <= 1 OrElse
               Not railRectPx.Contains(ptPx.X, ptPx.Y) Then Return False
            ' A press inside the rail is always absorbed. The drag latch, however, takes the
            ' adapter's own result.
            _isDragging = scroll.MouseDown(ptPx, stepPx, friction)
            _isHover = True
            Return True
        End Function

        ''' <summary>
        ''' Processes a left-button release while dragging.
        ''' Does not gate on rail containment.
        ''' </summary>
        Friend Function HandleMouseUp(scroll As SkiaScrollAdapter) As Boolean
            If Not _isDragging Then Return False
            _isDragging = False
            ' With no adapter the release is still reported as consumed.
            If scroll Is Nothing Then Return True
            Return scroll.MouseUp()
        End Function

        ''' <summary>
        ''' Processes an external mouse-leave event on the parent control.
        ''' Blocked during active drag — the thumb follows the cursor even outside the rail.
        ''' Only _isHover decides the return value.
        ''' </summary>
        Friend Function HandleMouseLeave(scroll As SkiaScrollAdapter) As Boolean
            If _isDragging Then Return False
            Dim handled = False
            If _isHover Then
                _isHover = False
                handled = True
            End If
            ' The adapter's result is ignored, and its exceptions are swallowed at the input
            ' boundary.
            If scroll IsNot Nothing Then
                Try
                    scroll.MouseLeave()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "HandleMouseLeave")
                End Try
            End If
            Return handled
        End Function

        ''' <summary>
        ''' Hard reset for OS-forced capture loss or form deactivation.
        ''' Clears all state and stops every active interaction unconditionally.
        ''' Returns True if something was active and requires invalidation.
        ''' </summary>
        Friend Function Cancel(scroll As SkiaScrollAdapter) As Boolean
            ' Captured before the flags are reset. The flags are reset after the adapter call even
            ' if that call threw.
            Dim handled = _isDragging OrElse _isHover
            If scroll IsNot Nothing Then
                Try
                    scroll.CancelInteraction()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Cancel")
                End Try
            End If
            _isDragging = False
            _isHover = False
            Return handled
        End Function

    End Class

End Namespace
