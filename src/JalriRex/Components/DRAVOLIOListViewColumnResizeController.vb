' Tracks column resizing on a list-view header: which column's right-edge grip is hovered and,
' during a drag, the pointer x and width the drag started from. The expected sequence is
' UpdateHover while idle, BeginDrag on press, UpdateDrag on each move and EndDrag on release.
' While a drag is active, UpdateHover and ClearHoverOnly leave the hover unchanged. Widths are
' written directly into the column objects in DIPs, and each method returns True only when its own
' state or a column width changed.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOListViewColumnResizeController
        ''' <summary>
        ''' Half the grip width in DIPs. HitTest floors the pixel value at 2, so at DPI 0.25 the
        ''' computed 1 px becomes 2 px.
        ''' </summary>
        Public Const ResizeGripHalfWidthDip As Single = 4.0F

        Private _hoverColumnIndex As Integer = -1
        Private _dragColumnIndex As Integer = -1
        Private _isDragging As Boolean = False
        Private _dragStartXPx As Single = 0.0F
        Private _dragStartWidthDip As Single = 0.0F

        Public ReadOnly Property HoverColumnIndex As Integer
            Get
                Return _hoverColumnIndex
            End Get
        End Property

        Public ReadOnly Property DragColumnIndex As Integer
            Get
                Return _dragColumnIndex
            End Get
        End Property

        Public ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        Public Sub Reset()
            _hoverColumnIndex = -1
            _dragColumnIndex = -1
            _isDragging = False
            _dragStartXPx = 0.0F
            _dragStartWidthDip = 0.0F
        End Sub

        Public Sub CancelInteraction()
            Reset()
        End Sub

        Public Function UpdateHover(
        headerRectPx As SKRect,
        columnRectsPx As List(Of SKRect),
        columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
        dpi As Single,
        ptPx As SKPoint) As Boolean

            ' During a drag, the hover index stays on the dragged column.
            If _isDragging Then
                Return False
            End If

            Dim hit As DRAVOLIOListViewColumnResizeHit =
            HitTest(headerRectPx, columnRectsPx, columns, dpi, ptPx)

            Dim nextHover As Integer = If(hit.IsValid, hit.ColumnIndex, -1)
            If nextHover = _hoverColumnIndex Then
                Return False
            End If

            _hoverColumnIndex = nextHover
            Return True
        End Function

        Public Function BeginDrag(
        headerRectPx As SKRect,
        columnRectsPx As List(Of SKRect),
        columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
        dpi As Single,
        ptPx As SKPoint) As Boolean

            Dim hit As DRAVOLIOListViewColumnResizeHit =
            HitTest(headerRectPx, columnRectsPx, columns, dpi, ptPx)

            If Not hit.IsValid Then
                Return False
            End If

            If hit.ColumnIndex < 0 OrElse hit.ColumnIndex >= columns.Count Then
                Return False
            End If

            Dim column = columns(hit.ColumnIndex)
            If column Is Nothing OrElse Not column.Visible Then
                Return False
            End If

            ' A positive FillWeight is set to zero when the drag begins, and EndDrag does not
            ' restore it.
            If column.FillWeight > 0.0F Then
                column.FillWeight = 0.0F
            End If

            _isDragging = True
            _dragColumnIndex = hit.ColumnIndex
            _hoverColumnIndex = hit.ColumnIndex
            _dragStartXPx = ptPx.X
            ' The start width is at least MinWidthDip, so a column stored narrower than its
            ' minimum starts the drag from the minimum.
            _dragStartWidthDip = Math.Max(column.MinWidthDip, column.WidthDip)
            Return True
        End Function

        Public Function UpdateDrag(
        columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
        dpi As Single,
        ptPx As SKPoint) As Boolean

            If Not _isDragging Then Return False
            If _dragColumnIndex < 0 OrElse _dragColumnIndex >= columns.Count Then Return False
            If dpi <= 0.0F Then Return False

            Dim column = columns(_dragColumnIndex)
            If column Is Nothing Then Return False

            ' Width is recomputed from the drag start on every move, not accumulated. For example,
            ' at DPI 2, starting at x 100 with 80 DIP and moving to x 160 gives 80 + 30 = 110 DIP.
            ' The result never drops below 24 DIP or the column's MinWidthDip.
            Dim deltaDip As Single = (ptPx.X - _dragStartXPx) / dpi
            Dim nextWidth As Single = _dragStartWidthDip + deltaDip

            Dim minWidth As Single = Math.Max(24.0F, column.MinWidthDip)
            If nextWidth < minWidth Then nextWidth = minWidth

            If Math.Abs(nextWidth - column.WidthDip) < 0.0001F Then
                Return False
            End If

            column.WidthDip = nextWidth
            Return True
        End Function

        Public Function EndDrag() As Boolean
            If Not _isDragging Then Return False

            ' The hover index stays on the dragged column until the next UpdateHover or
            ' ClearHoverOnly.
            _isDragging = False
            _dragColumnIndex = -1
            Return True
        End Function

        Public Function HitTest(
        headerRectPx As SKRect,
        columnRectsPx As List(Of SKRect),
        columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
        dpi As Single,
        ptPx As SKPoint) As DRAVOLIOListViewColumnResizeHit

            Dim invalid As New DRAVOLIOListViewColumnResizeHit With {
            .ColumnIndex = -1,
            .GripRectPx = SKRect.Empty,
            .IsValid = False
        }

            If headerRectPx.Width <= 1.0F OrElse headerRectPx.Height <= 1.0F Then
                Return invalid
            End If

            If Not headerRectPx.Contains(ptPx.X, ptPx.Y) Then
                Return invalid
            End If

            If columnRectsPx Is Nothing OrElse columnRectsPx.Count <= 1 Then
                Return invalid
            End If

            If columns Is Nothing OrElse columns.Count <= 0 Then
                Return invalid
            End If

            Dim gripHalfWidthPx As Single = Math.Max(2.0F, ResizeGripHalfWidthDip * dpi)
            Dim visibleIndex As Integer = -1

            For columnIndex = 0 To columns.Count - 1
                Dim column = columns(columnIndex)
                If column Is Nothing OrElse Not column.Visible Then
                    Continue For
                End If

                visibleIndex += 1

                ' Column rects follow visible order, and the loop stops before the last rect, so
                ' the final visible column has no grip. A hit reports the index into columns, not
                ' the visible index.
                If visibleIndex < 0 OrElse visibleIndex >= columnRectsPx.Count OrElse visibleIndex >= columnRectsPx.Count - 1 Then
                    Exit For
                End If

                Dim itemRect = columnRectsPx(visibleIndex)

                ' The grip spans the full header height and is centered on the column's right
                ' edge.
                Dim gripRect As New SKRect(
                itemRect.Right - gripHalfWidthPx,
                headerRectPx.Top,
                itemRect.Right + gripHalfWidthPx,
                headerRectPx.Bottom)

                If gripRect.Contains(ptPx.X, ptPx.Y) Then
                    Return New DRAVOLIOListViewColumnResizeHit With {
                    .ColumnIndex = columnIndex,
                    .GripRectPx = gripRect,
                    .IsValid = True
                }
                End If
            Next

            Return invalid
        End Function

        Public Function ClearHoverOnly() As Boolean
            If _isDragging Then
                Return False
            End If

            If _hoverColumnIndex = -1 Then
                Return False
            End If

            _hoverColumnIndex = -1
            Return True
        End Function

    End Class

End Namespace
