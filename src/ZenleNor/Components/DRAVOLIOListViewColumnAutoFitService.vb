' Computes a width for one list view column that fits its header text and the cell text of every
' item, plus room for non-text elements, and stores it on the column. The header is measured with
' the Small text style and cells with Body, both in pixels. The result is converted to dips with
' the context DPI and floored at the column's minimum width. A missing context, typography or
' paint, or an out-of-range or hidden column, returns False without touching the column. Otherwise
' True means the width actually changed.
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.TextRendering

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOListViewColumnAutoFitService
        Private Sub New()
        End Sub

        Friend Shared Function AutoFitColumn(columnIndex As Integer,
                                             columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                             items As IReadOnlyList(Of DRAVOLIOListViewItem),
                                             ctx As JalriRexContext,
                                             itemIconSizeDip As Single,
                                             sortColumnIndex As Integer,
                                             sortDirection As DRAVOLIOListViewSortDirection) As Boolean
            If ctx Is Nothing Then Return False
            If columns Is Nothing Then Return False
            If columnIndex < 0 OrElse columnIndex >= columns.Count Then Return False

            Dim column As DRAVOLIOListViewColumn = columns(columnIndex)
            If column Is Nothing OrElse Not column.Visible Then Return False

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim t As DRAVOLIOTypography = ctx.Typography
            If t Is Nothing Then Return False

            Dim headerPaint As SKPaint = t.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ctx.TextColorTheme.PrimaryText)
            Dim bodyPaint As SKPaint = t.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ctx.TextColorTheme.PrimaryText)
            If headerPaint Is Nothing OrElse bodyPaint Is Nothing Then Return False

            ' The visible position decides whether this is the first shown column, which is the
            ' one that carries the item icon.
            Dim visibleIndex As Integer = DRAVOLIOListViewColumnLayoutEngine.GetVisibleColumnIndex(columns, columnIndex)
            If visibleIndex < 0 Then Return False

            Dim maxTextWidth As Single = 0.0F

            '#Region "Measure header text"
            Dim headerText As String = If(column.Text, String.Empty)
            maxTextWidth = Math.Max(maxTextWidth, DRAVOLIOShapedText.MeasureWidth(headerText, headerPaint))
            '#End Region

            '#Region "Measure item cell text"
            If items IsNot Nothing Then
                ' Null items are skipped and null cell text counts as empty. Cells are read by the
                ' model column index, not the visible position.
                For Each item As DRAVOLIOListViewItem In items
                    If item Is Nothing Then Continue For

                    Dim cellText As String = item.GetCellText(columnIndex)
                    maxTextWidth = Math.Max(maxTextWidth, DRAVOLIOShapedText.MeasureWidth(If(cellText, String.Empty), bodyPaint))
                Next
            End If
            '#End Region

            '#Region "Add non-text affordance slop"
            Dim affordancePx As Single = 20.0F * dpi

            ' Every column gets 20 dip of slop. The first visible column adds the icon size plus
            ' the icon-text gap, and the sorted column adds 14 dip for the sort glyph. At DPI 1.5,
            ' a non-first sorted column with 100 px of text gets 100 + 30 + 21 = 151 px.
            If visibleIndex = 0 Then
                affordancePx += (itemIconSizeDip + CollectionTokens.IconTextGapDip) * dpi
            End If

            If sortColumnIndex = columnIndex AndAlso sortDirection <> DRAVOLIOListViewSortDirection.None Then
                affordancePx += 14.0F * dpi
            End If

            Dim widthPx As Single = maxTextWidth + affordancePx
            ' Continuing the example, 151 px / 1.5 gives about 100.67 dip, which is then raised to
            ' MinWidthDip if it falls below.
            Dim widthDip As Single = widthPx / dpi
            If widthDip < column.MinWidthDip Then widthDip = column.MinWidthDip

            ' The tolerance keeps float noise from counting as a change, so False here means the
            ' column was left as it was.
            If Math.Abs(column.WidthDip - widthDip) < 0.0001F Then Return False

            column.WidthDip = widthDip
            Return True
            '#End Region
        End Function

    End Class
End Namespace
