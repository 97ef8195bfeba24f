Option Strict On
Option Explicit On

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Shared floating-panel drag owner for DRAVOLIO panel hosts.
    ''' Owns drag state, offset, bounds clamping, and shared shell hit policy.
    ''' Hosts still own invalidate, cursor, and value commit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellDragController

        Private _isDragging As Boolean
        Private _dragOffsetPx As SkiaSharp.SKPoint
        Private _dragBoundsPx As SkiaSharp.SKRect

        ''' <summary>
        ''' True while a floating panel drag gesture is active.
        ''' </summary>
        Public ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        ''' <summary>
        ''' Attempts to begin dragging from the shared shell header.
        ''' The caller still owns whether the host is currently eligible to drag.
        ''' </summary>
        Public Function BeginDrag(pointerPx As SkiaSharp.SKPoint,
                                  shellResult As DRAVOLIOPanelShellResult,
                                  currentBoundsPx As SkiaSharp.SKRect,
                                  button As System.Windows.Forms.MouseButtons) As Boolean
            ' Only a left-button press on the header area starts a drag.
            If button <> System.Windows.Forms.MouseButtons.Left Then Return False
            If shellResult Is Nothing Then Return False
            If currentBoundsPx.IsEmpty Then Return False
            If shellResult.HitTest(pointerPx) <> DRAVOLIOPanelShellHitTarget.Header Then Return False

            _isDragging = True
            _dragBoundsPx = currentBoundsPx
            ' This keeps the grab point fixed under the pointer. Grabbing 20 px right of the left
            ' edge keeps the left edge 20 px left of the pointer.
            _dragOffsetPx = New SkiaSharp.SKPoint(
                pointerPx.X - currentBoundsPx.Left,
                pointerPx.Y - currentBoundsPx.Top)

            Return True
        End Function

        ''' <summary>
        ''' Moves the active drag and returns the next clamped host bounds.
        ''' Host is responsible for invalidating when the returned bounds differ.
        ''' </summary>
        Public Function DragTo(pointerPx As SkiaSharp.SKPoint,
                               allowedBoundsPx As SkiaSharp.SKRect) As SkiaSharp.SKRect
            ' Outside a drag, the last bounds come back unchanged.
            If Not _isDragging Then Return _dragBoundsPx

            ' The size is kept from BeginDrag; dragging only moves the panel.
            Dim width = _dragBoundsPx.Width
            Dim height = _dragBoundsPx.Height
            Dim left = pointerPx.X - _dragOffsetPx.X
            Dim top = pointerPx.Y - _dragOffsetPx.Y

            ' Empty allowed bounds turn clamping off.
            If Not allowedBoundsPx.IsEmpty Then
                ' Max is applied after Min, so a panel wider than the allowed area pins to its
                ' left or top edge. For example, with allowed 0 to 800 and width 300, left clamps
                ' into 0 to 500.
                left = Math.Max(allowedBoundsPx.Left, Math.Min(left, allowedBoundsPx.Right - width))
                top = Math.Max(allowedBoundsPx.Top, Math.Min(top, allowedBoundsPx.Bottom - height))
            End If

            _dragBoundsPx = New SkiaSharp.SKRect(left, top, left + width, top + height)
            Return _dragBoundsPx
        End Function

        ''' <summary>
        ''' Ends the active drag.
        ''' </summary>
        Public Sub EndDrag()
            ' This only clears the flag; the last dragged bounds stay stored.
            _isDragging = False
        End Sub

        ''' <summary>
        ''' Cancels the active drag without committing a new host value.
        ''' </summary>
        Public Sub Cancel()
            ' This behaves the same as EndDrag here. Committing or discarding the new bounds is up
            ' to the host.
            _isDragging = False
        End Sub

    End Class

End Namespace
