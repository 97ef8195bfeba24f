' Tracks whether the pointer is over or dragging the scrollbar rail and routes mouse events to a
' SkiaScrollAdapter. Each handler takes the adapter and, where needed, the rail rectangle and
' point in pixels, updates the two flags and returns a Boolean the caller can act on. A drag
' starts only when the adapter consumes a press and ends on mouse up or Cancel. While it lasts,
' moves are forwarded even outside the rail and a mouse leave is ignored.
Imports JalriRex
Imports JalriRex.Diagnostics
Imports JalriRex.SkiaScroll
Imports SkiaSharp

Namespace JalriRex.SkiaScroll

    Friend NotInheritable Class DRAVOLIOScrollInteractionController

        Private _isHover As Boolean = False
        Private _isDragging As Boolean = False

        Public ReadOnly Property IsHover As Boolean
            Get
                Return _isHover
            End Get
        End Property

        Public ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        Public Function HandleMove(scroll As SkiaScrollAdapter,
                               railRectPx As SKRect,
                               ptPx As SKPoint) As Boolean

            If scroll Is Nothing Then Return False

            ' A rail one pixel wide or narrower never counts as hit, while an active drag keeps
            ' forwarding moves wherever the pointer goes.
            If (railRectPx.Width > 1 AndAlso railRectPx.Contains(ptPx.X, ptPx.Y)) OrElse _isDragging Then
                _isHover = True
                scroll.MouseMove(ptPx)
                Return True
            End If

            If _isHover Then
                _isHover = False
                ' Leaving the rail clears hover but still reports False, the same as a move that
                ' never touched it.
                Return False
            End If

            Return False
        End Function

        Public Function HandleMouseDown(scroll As SkiaScrollAdapter,
                                    railRectPx As SKRect,
                                    ptPx As SKPoint,
                                    stepPx As Single,
                                    friction As Single) As Boolean

            If scroll Is Nothing Then Return False
            If railRectPx.Width <= 1.0F OrElse railRectPx.Height <= 1.0F Then Return False
            If Not railRectPx.Contains(ptPx.X, ptPx.Y) Then Return False

            ' friction is passed as the adapter's pageFactor argument. The drag flag mirrors
            ' whether the adapter consumed the press, yet any press inside the rail returns True.
            _isDragging = scroll.MouseDown(ptPx, stepPx, friction)
            _isHover = True
            Return True
        End Function

        Public Function HandleMouseUp(scroll As SkiaScrollAdapter) As Boolean

            If Not _isDragging Then Return False

            _isDragging = False

            ' The drag flag is already cleared, so the release counts as handled even with no
            ' adapter.
            If scroll Is Nothing Then Return True
            Return scroll.MouseUp()
        End Function

        Public Function HandleMouseLeave(scroll As SkiaScrollAdapter) As Boolean

            ' A leave during a drag is ignored so the drag survives the pointer exiting the
            ' control.
            If _isDragging Then Return False

            Dim changed As Boolean = False

            If _isHover Then
                _isHover = False
                changed = True
            End If

            If scroll IsNot Nothing Then
                Try
                    scroll.MouseLeave()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            Return changed
        End Function

        Public Function Cancel(scroll As SkiaScrollAdapter) As Boolean

            ' Captured before the flags are reset, so the result reflects the state before
            ' cancelling.
            Dim changed As Boolean = _isDragging OrElse _isHover

            If scroll IsNot Nothing Then
                Try
                    scroll.CancelInteraction()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            ' The flags are cleared even if the adapter threw, since that exception is swallowed
            ' above.
            _isDragging = False
            _isHover = False

            Return changed
        End Function

    End Class

End Namespace
