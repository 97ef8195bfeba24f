' Decides, directly from the column list and without caching, how many leading columns to pin and
' how wide they are. Widths are recomputed on each call. Pinning happens only when the content
' overflows the viewport, the first visible column fits within the token's ratio of the viewport,
' and enough scrollable width remains. The count is the first visible column's index plus one, so
' hidden leading columns come along. ResolvePinnedWidthPx adds only the visible ones among them.
Imports ZenleNor.Values

Namespace ZenleNor.Components
    ''' <summary>
    ''' Stateless form of the pinning rules that DRAVOLIODataGridColumnViewportCache applies to its
    ''' cached widths.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridPinnedColumnPolicy
        Private Sub New()
        End Sub

        Friend Shared Function ResolvePinnedLeadingColumnCount(columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                                               totalContentWidthPx As Single,
                                                               viewportWidthPx As Single,
                                                               dpi As Single) As Integer
            If columns Is Nothing OrElse columns.Count = 0 Then
                Return 0
            End If

            ' Within half a pixel counts as no overflow, matching
            ' DRAVOLIODataGridHorizontalViewport.HasOverflow.
            If totalContentWidthPx <= viewportWidthPx + 0.5F Then
                Return 0
            End If

            Dim firstVisibleColumnIndex As Integer = -1
            Dim firstVisibleColumnWidthPx As Single = 0.0F
            Dim safeDpi = ResolveSafeDpi(dpi)
            ' The search stops at the first non-null visible column; its width uses the same
            ' max(MinWidthDip, WidthDip) times DPI rule as the layout code.
            For index = 0 To columns.Count - 1
                Dim column = columns(index)
                If column IsNot Nothing AndAlso column.IsVisible Then
                    firstVisibleColumnIndex = index
                    firstVisibleColumnWidthPx = Math.Max(column.MinWidthDip, column.WidthDip) * safeDpi
                    Exit For
                End If
            Next

            ' No visible column, or a zero-width one, means nothing can be pinned.
            If firstVisibleColumnIndex < 0 OrElse firstVisibleColumnWidthPx <= 0.0F Then
                Return 0
            End If

            ' A pinned leading column remains a compact identity/anchor rail.
            Dim maximumAllowedWidth = viewportWidthPx * DataGridTokens.PinnedColumnMaxViewportRatio
            If firstVisibleColumnWidthPx > maximumAllowedWidth Then
                Return 0
            End If

            ' For example, with a 500 px viewport, a 120 px first column and a token that resolves
            ' to 400 px, the remaining 380 px is too little, so nothing is pinned.
            Dim minimumScrollableWidth = DataGridTokens.ToPx(DataGridTokens.PinnedColumnMinimumScrollableViewportDip, safeDpi)
            If viewportWidthPx - firstVisibleColumnWidthPx < minimumScrollableWidth Then
                Return 0
            End If

            Return firstVisibleColumnIndex + 1
        End Function

        Friend Shared Function ResolvePinnedWidthPx(columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                                    pinnedLeadingColumnCount As Integer,
                                                    dpi As Single) As Single
            If columns Is Nothing OrElse pinnedLeadingColumnCount <= 0 Then
                Return 0.0F
            End If

            Dim safeDpi = ResolveSafeDpi(dpi)
            Dim pinnedWidth As Single = 0.0F
            ' The loop bound is clamped to the column count, so a pin count larger than the list
            ' reads no index past its end.
            For index = 0 To Math.Min(columns.Count, pinnedLeadingColumnCount) - 1
                Dim column = columns(index)
                If column IsNot Nothing AndAlso column.IsVisible Then
                    pinnedWidth += Math.Max(column.MinWidthDip, column.WidthDip) * safeDpi
                End If
            Next

            Return Math.Max(0.0F, pinnedWidth)
        End Function

        Private Shared Function ResolveSafeDpi(dpi As Single) As Single
            Return If(dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi), 1.0F, dpi)
        End Function
    End Class
End Namespace
