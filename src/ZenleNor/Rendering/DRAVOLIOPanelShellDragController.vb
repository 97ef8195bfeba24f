' Moves a panel shell while the left button drags its header. BeginDrag records where inside the
' bounds the pointer grabbed, DragTo turns each later pointer position into new bounds of the same
' size, and EndDrag or Cancel stops the move.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Windows.Forms
Imports SkiaSharp

Namespace ZenleNor.Rendering

''' <summary>
''' Panel shell-ի լիարժեք գործողության հայելային կառավարիչ։
''' UI widget-ների մակարդակի վերաբերյալ համակարգի իմացությունը չի պահպանում։
''' </summary>
Friend NotInheritable Class DRAVOLIOPanelShellDragController

    Private _isDragging As Boolean
    Private _dragOffsetPx As SKPoint
    Private _dragBoundsPx As SKRect

    Friend ReadOnly Property IsDragging As Boolean
        Get
            Return _isDragging
        End Get
    End Property

    Friend Function BeginDrag(
        pointerPx As SKPoint,
        shellResult As DRAVOLIOPanelShellResult,
        currentBoundsPx As SKRect,
        button As MouseButtons) As Boolean

        If button <> MouseButtons.Left Then Return False
        If shellResult Is Nothing Then Return False
        If currentBoundsPx.IsEmpty Then Return False

        ' A drag starts only on a press that the shell result hit-tests as the header; any other
        ' target leaves the state unchanged.
        If shellResult.HitTest(pointerPx) <> DRAVOLIOPanelShellHitTarget.Header Then Return False

        _isDragging = True

        _dragBoundsPx = currentBoundsPx

        ' The grab offset keeps the same point of the panel under the pointer: a press at (150,40)
        ' on bounds starting at (100,20) stores (50,20).
        _dragOffsetPx = New SKPoint(
            pointerPx.X - currentBoundsPx.Left,
            pointerPx.Y - currentBoundsPx.Top)

        Return True
    End Function

    Friend Function DragTo(
        pointerPx As SKPoint,
        allowedBoundsPx As SKRect) As SKRect

        If Not _isDragging Then
            ' Outside a drag, the last bounds are returned unchanged; before the first drag these
            ' are the default empty rectangle.
            Return _dragBoundsPx
        End If

        Dim width As Single = _dragBoundsPx.Width
        Dim height As Single = _dragBoundsPx.Height

        Dim left As Single = pointerPx.X - _dragOffsetPx.X
        Dim top As Single = pointerPx.Y - _dragOffsetPx.Y

        If Not allowedBoundsPx.IsEmpty Then

            ' Keeps the panel inside the allowed area. With an allowed range of 0..400 and a width
            ' of 200, a left of 250 becomes 200, and a panel wider than the area is pinned to its
            ' left edge.
            left = Math.Max(allowedBoundsPx.Left, Math.Min(left, allowedBoundsPx.Right - width))
            top = Math.Max(allowedBoundsPx.Top, Math.Min(top, allowedBoundsPx.Bottom - height))

        End If

        _dragBoundsPx = New SKRect(left, top, left + width, top + height)

        Return _dragBoundsPx
    End Function

    Friend Sub EndDrag()

        _isDragging = False
    End Sub

    ''' <summary>
    ''' Does the same as EndDrag: the flag is cleared and the last bounds from DragTo are kept.
    ''' </summary>
    Friend Sub Cancel()

        _isDragging = False
    End Sub

End Class

End Namespace
