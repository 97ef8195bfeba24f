' Tracks the pointer over a list view header so the grip at a column's right edge can be hovered
' and dragged to resize that column. HitTest maps a point to a grip by walking the visible columns
' in step with the laid-out column rects, and both UpdateHover and BeginDrag rely on it. A drag
' runs BeginDrag, then UpdateDrag per move, then EndDrag, or it is abandoned through Reset or
' CancelInteraction. The dragging flag and drag index are shared across these calls, and the inner
' drag-resize controller holds the drag's start and limits. The file also defines immutable event
' args carrying a clicked column index and a sort direction.
Imports SkiaSharp
Imports ZenleNor.General

Namespace ZenleNor.Components
    ''' <summary>
    ''' These args can only be constructed inside the assembly, and both values are fixed at
    ''' construction.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOListViewColumnClickEventArgs
        Inherits EventArgs

        Private ReadOnly _ColumnIndex As Integer
        Private ReadOnly _Direction As DRAVOLIOListViewSortDirection

        Friend Sub New(columnIndex As Integer, direction As DRAVOLIOListViewSortDirection)
            _ColumnIndex = columnIndex
            _Direction = direction
        End Sub

        Public ReadOnly Property ColumnIndex As Integer
            Get
                Return _ColumnIndex
            End Get
        End Property

        Public ReadOnly Property Direction As DRAVOLIOListViewSortDirection
            Get
                Return _Direction
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIOListViewColumnResizeController
        ''' <summary>
        ''' The inner controller owns the drag math. This class owns only the hover, drag index and
        ''' dragging state around it.
        ''' </summary>
        Private ReadOnly _resize As New DRAVOLIODragResizeController()

        ''' <summary>
        ''' This half width in dips is handed to the grip-rect policy at each column's right edge.
        ''' </summary>
        Friend Const ResizeGripHalfWidthDip As Single = 4.0F

        ''' <summary>
        ''' A value of -1 means no column, for both the hover index and the drag index.
        ''' </summary>
        Private _hoverColumnIndex As Integer = -1
        Private _dragColumnIndex As Integer = -1
        Private _isDragging As Boolean = False

        Friend ReadOnly Property HoverColumnIndex As Integer
            Get
                Return _hoverColumnIndex
            End Get
        End Property

        Friend ReadOnly Property DragColumnIndex As Integer
            Get
                Return _dragColumnIndex
            End Get
        End Property

        Friend ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        ''' <summary>
        ''' Reset clears hover and drag together and cancels the inner controller, so no stale drag
        ''' survives. CancelInteraction does exactly the same.
        ''' </summary>
        Friend Sub Reset()
            _hoverColumnIndex = -1
            _dragColumnIndex = -1
            _isDragging = False
            _resize.Cancel()
        End Sub

        Friend Sub CancelInteraction()
            Reset()
        End Sub

        ''' <summary>
        ''' Hover is frozen during a drag, so the highlight stays on the dragged column. The method
        ''' returns True only when the hovered grip changes, which tells the caller a repaint is
        ''' due.
        ''' </summary>
        Friend Function UpdateHover(headerRectPx As SKRect,
                                    columnRectsPx As List(Of SKRect),
                                    columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                    dpi As Single,
                                    ptPx As SKPoint) As Boolean
            If _isDragging Then Return False

            Dim hit As DRAVOLIOListViewColumnResizeHit = HitTest(headerRectPx, columnRectsPx, columns, dpi, ptPx)
            Dim nextHoverIndex As Integer = If(hit.IsValid, hit.ColumnIndex, -1)
            If nextHoverIndex = _hoverColumnIndex Then Return False

            _hoverColumnIndex = nextHoverIndex
            Return True
        End Function

        Friend Function BeginDrag(headerRectPx As SKRect,
                                  columnRectsPx As List(Of SKRect),
                                  columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                  dpi As Single,
                                  ptPx As SKPoint) As Boolean
            Dim hit As DRAVOLIOListViewColumnResizeHit = HitTest(headerRectPx, columnRectsPx, columns, dpi, ptPx)
            If Not hit.IsValid Then Return False
            If hit.ColumnIndex < 0 OrElse hit.ColumnIndex >= columns.Count Then Return False

            Dim column As DRAVOLIOListViewColumn = columns(hit.ColumnIndex)
            If column Is Nothing Then Return False
            If Not column.Visible Then Return False

            ' Starting a drag on a fill-weighted column sets its fill weight to zero, so it is
            ' sized by its width from then on.
            If column.FillWeight > 0.0F Then
                column.SetFillWeightFromResize(0.0F)
            End If

            ' These values come from the column's dip minimum and width, normalized by the resize
            ' policy with the constants 24 and 120.
            Dim minPx As Single = DRAVOLIOResizeInteractionPolicy.NormalizeMinimumDip(column.MinWidthDip, 24.0F)
            Dim startPx As Single = DRAVOLIOResizeInteractionPolicy.NormalizeWidthDip(column.WidthDip, minPx, 120.0F)

            ' The controller receives the pointer X, the start width, the minimum and an upper cap
            ' of 32768. If it refuses, this object's state stays unchanged.
            If Not _resize.Begin(hit.ColumnIndex, ptPx.X, startPx, minPx, 32768.0F, 1.0F) Then
                Return False
            End If

            ' Hover is pinned to the dragged column, and UpdateHover will not move it until the
            ' drag ends.
            _isDragging = True
            _dragColumnIndex = hit.ColumnIndex
            _hoverColumnIndex = hit.ColumnIndex
            Return True
        End Function

        Friend Function UpdateDrag(columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                   dpi As Single,
                                   ptPx As SKPoint) As Boolean
            If Not _isDragging Then Return False
            If _dragColumnIndex < 0 OrElse _dragColumnIndex >= columns.Count Then Return False

            Dim column As DRAVOLIOListViewColumn = columns(_dragColumnIndex)
            If column Is Nothing Then Return False

            ' The column's current WidthDip, the pointer X and a safe DPI go to Update. Whatever
            ' width is left in dragWidthPx is applied through SetWidthDipFromResize, and that
            ' call's result is returned.
            Dim dragWidthPx As Single = column.WidthDip
            If Not _resize.Update(ptPx.X, PixelSnap.SafeDpi(dpi), dragWidthPx) Then
                Return False
            End If

            Return column.SetWidthDipFromResize(dragWidthPx)
        End Function

        ''' <summary>
        ''' Ending a drag leaves the hover index alone, so the grip stays highlighted until the next
        ''' hover update. This returns False if no drag was active.
        ''' </summary>
        Friend Function EndDrag() As Boolean
            If Not _isDragging Then Return False

            _resize.EndDrag()
            _isDragging = False
            _dragColumnIndex = -1
            Return True
        End Function

        ''' <summary>
        ''' The column rects are indexed by visible position, but the returned index is the model
        ''' index. The last visible column has no grip, so fewer than two rects never hit. With
        ''' columns A (hidden), B and C and rects [B, C], only B's right edge is tested, and a hit
        ''' there returns 1.
        ''' </summary>
        Friend Function HitTest(headerRectPx As SKRect,
                                columnRectsPx As List(Of SKRect),
                                columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                dpi As Single,
                                ptPx As SKPoint) As DRAVOLIOListViewColumnResizeHit
            Dim result As DRAVOLIOListViewColumnResizeHit = Nothing
            result.ColumnIndex = -1
            result.GripRectPx = SKRect.Empty
            result.IsValid = False

            ' A degenerate header rect, or a point outside the header, yields the invalid result
            ' with ColumnIndex -1.
            If headerRectPx.Width <= 1.0F OrElse headerRectPx.Height <= 1.0F Then Return result
            If Not headerRectPx.Contains(ptPx.X, ptPx.Y) Then Return result
            If columnRectsPx Is Nothing OrElse columnRectsPx.Count <= 1 Then Return result
            If columns Is Nothing OrElse columns.Count <= 0 Then Return result

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Dim visibleColumnIndex As Integer = -1

            For i As Integer = 0 To columns.Count - 1
                Dim column As DRAVOLIOListViewColumn = columns(i)
                If column Is Nothing OrElse Not column.Visible Then Continue For

                visibleColumnIndex += 1
                If visibleColumnIndex < 0 OrElse visibleColumnIndex >= columnRectsPx.Count Then Exit For
                If visibleColumnIndex >= columnRectsPx.Count - 1 Then Exit For

                Dim colRectPx As SKRect = columnRectsPx(visibleColumnIndex)
                Dim resizeGripPx As SKRect = DRAVOLIOResizeInteractionPolicy.ResolveVerticalGripRect(
                    colRectPx.Right,
                    headerRectPx.Top,
                    headerRectPx.Bottom,
                    safeDpi,
                    ResizeGripHalfWidthDip)

                If resizeGripPx.Contains(ptPx.X, ptPx.Y) Then
                    result.ColumnIndex = i
                    result.GripRectPx = resizeGripPx
                    result.IsValid = True
                    Return result
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' This clears only the hover state and never touches a drag in progress. It returns True
        ''' only if a hover was actually cleared.
        ''' </summary>
        Friend Function ClearHoverOnly() As Boolean
            If _isDragging Then Return False
            If _hoverColumnIndex = -1 Then Return False

            _hoverColumnIndex = -1
            Return True
        End Function
    End Class
End Namespace
