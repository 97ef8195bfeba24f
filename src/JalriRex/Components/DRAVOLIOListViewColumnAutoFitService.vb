' Sizes one list-view column to fit its text. It measures the header with the Small style and each
' item's cell for that column with the Body style, takes the widest, adds padding and converts the
' result to DIPs. The result is written into the column's WidthDip. It returns True only when the
' stored width changed, and False when the context, typography, a paint or the column is missing
' or the column is hidden.
Imports JalriRex.Theming
Imports JalriRex.TextRendering
Imports JalriRex.Values
Imports SkiaSharp
Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOListViewColumnAutoFitService
        Private Sub New()
        End Sub

        Public Shared Function AutoFitColumn(
        columnIndex As Integer,
        columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
        items As IReadOnlyList(Of DRAVOLIOListViewItem),
        ctx As ThemeContext,
        itemIconSizeDip As Single,
        sortColumnIndex As Integer,
        sortDirection As DRAVOLIOListViewSortDirection) As Boolean

            If ctx Is Nothing Then Return False
            If columns Is Nothing Then Return False
            If columnIndex < 0 OrElse columnIndex >= columns.Count Then Return False

            Dim column = columns(columnIndex)
            If column Is Nothing OrElse Not column.Visible Then
                Return False
            End If

            Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim activeTypography = ctx.Typography
            If activeTypography Is Nothing Then Return False

            Dim headerPaint = activeTypography.GetPaint(
            Typography.TextStyle.Small,
            ctx.TextColorTheme.PrimaryText)

            Dim bodyPaint = activeTypography.GetPaint(
            Typography.TextStyle.Body,
            ctx.TextColorTheme.PrimaryText)

            If (headerPaint Is Nothing) OrElse (bodyPaint Is Nothing) Then Return False

            Dim visualOrder As Integer =
            DRAVOLIOListViewColumnLayoutEngine.GetVisibleColumnIndex(columns, columnIndex)
            If visualOrder < 0 Then Return False

            Dim desiredContentWidthPx As Single = 0.0F

            Dim headerText As String = column.Text
            If headerText Is Nothing Then headerText = String.Empty

            desiredContentWidthPx = Math.Max(
            desiredContentWidthPx,
            TextRendering.DRAVOLIOShapedText.MeasureWidth(headerText, headerPaint))

            If items IsNot Nothing Then
                For Each item In items
                    ' Null items are skipped and null texts measure as empty, so neither can widen
                    ' the column.
                    If item Is Nothing Then Continue For

                    Dim cellText As String = item.GetCellText(columnIndex)
                    If cellText Is Nothing Then cellText = String.Empty

                    desiredContentWidthPx = Math.Max(
                    desiredContentWidthPx,
                    TextRendering.DRAVOLIOShapedText.MeasureWidth(cellText, bodyPaint))
                Next
            End If

            ' Padding is 20 DIP, plus the icon size and 7 DIP for the first visible column, plus
            ' 14 DIP when this column is actively sorted. For example, at DPI 1.5 with 150 px of
            ' text, a 16 DIP icon and an active sort, the padding is 30 + 34.5 + 21 = 85.5 px. The
            ' width is then (150 + 85.5) / 1.5 = 157 DIP.
            Dim horizontalPaddingPx As Single = 20.0F * dpi

            If visualOrder = 0 Then
                horizontalPaddingPx += (itemIconSizeDip + 7.0F) * dpi
            End If

            If sortColumnIndex = columnIndex AndAlso sortDirection <> DRAVOLIOListViewSortDirection.None Then
                horizontalPaddingPx += 14.0F * dpi
            End If

            Dim desiredWidthDip As Single =
            (desiredContentWidthPx + horizontalPaddingPx) / dpi

            If desiredWidthDip < column.MinWidthDip Then
                desiredWidthDip = column.MinWidthDip
            End If

            ' Differences under 0.0001 DIP count as unchanged, so a repeated auto-fit on the same
            ' data returns False.
            If Math.Abs(column.WidthDip - desiredWidthDip) < 0.0001F Then
                Return False
            End If

            column.WidthDip = desiredWidthDip
            Return True
        End Function

    End Class

End Namespace
