' Derives the pixel layout of a list popup from a surface size, a dpi and an item count, and maps
' pointer positions to rows and item indices. Build nests rectangles from card to inner area to
' rows area to items area, decides how many rows fit, and reserves a scroll track when items
' overflow. The Metrics it returns feed ClampScrollRow, HitTestRow and GetRowRect, which rely on
' its VisibleRows, MaxScroll, RowH and ItemsArea. Scroll positions count whole rows.
Imports SkiaSharp
Imports JalriRex.FloatRuntime
Imports JalriRex.General
Imports JalriRex.Values
Imports JalriRex.Architecture

Namespace JalriRex.Components.ListPopup
    Friend NotInheritable Class ListPopupLayout
        Private Sub New()
        End Sub

        ''' <summary>
        ''' All lengths are in pixels; PreferredHeight is the card height that holds exactly
        ''' VisibleRows rows with the current margins.
        ''' </summary>
        Friend Structure Metrics
            Public Dpi As Single
            Public TotalItems As Integer
            Public VisibleRows As Integer
            Public MaxScroll As Integer
            Public OuterPad As Single
            Public InnerPad As Single
            Public ItemInset As Single
            Public RowH As Single
            Public Radius As Single
            Public Card As SKRect
            Public Inner As SKRect
            Public RowsArea As SKRect
            Public ItemsArea As SKRect
            Public HasScroll As Boolean
            Public ScrollTrack As SKRect
            Public PreferredHeight As Single
        End Structure

        Public Shared Function Build(contract As DRAVOLIOResolvedComponentContract, surfaceW As Integer, surfaceH As Integer, dpi As Single, totalItems As Integer) As Metrics
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)
            Dim m As New Metrics()
            m.Dpi = dpi
            m.TotalItems = Math.Max(0, totalItems)

            Dim spacingOuter As Single = 8.0F * dpi
            Dim spacingInner As Single = 8.0F * dpi
            Dim rowH As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium) * dpi
            Dim itemInset = Math.Max(4.0F, spacingInner * 0.55F)
            Dim scrollBarW = Math.Max(1.0F, spacingInner * 0.14F)
            Dim scrollBarGap = Math.Max(1.0F, spacingInner * 0.08F)
            m.OuterPad = spacingOuter
            m.InnerPad = spacingInner
            m.RowH = rowH
            ' The local itemInset only shifts RowsArea; the stored ItemInset stays 0, so
            ' GetRowRect adds no further inset.
            m.ItemInset = 0.0F

            Dim w = Math.Max(0.0F, CSng(surfaceW))
            Dim h = Math.Max(0.0F, CSng(surfaceH))
            m.Card = PixelSnap.SnapRectHalf(New SKRect(0.0F, 0.0F, w, h))

            m.Radius = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, m.Card, dpi)
            m.Radius = PixelSnap.SafeRadius(m.Radius)

            m.Inner = m.Card
            m.Inner.Left = m.Card.Left
            m.Inner.Right = m.Card.Right
            ' Inner loses a quarter of the outer spacing at the top and 0.55 of it at the bottom,
            ' each at least 1 px; at dpi 1 that is 2 px and 4.4 px.
            m.Inner.Top += Math.Max(1.0F, spacingOuter * 0.25F)
            m.Inner.Bottom -= Math.Max(1.0F, spacingOuter * 0.55F)
            m.Inner = PixelSnap.SnapRectHalf(m.Inner)

            m.RowsArea = m.Inner
            Dim itemsRowListGap As Single = Math.Max(0.0F, 3.0F * dpi)
            itemsRowListGap = Math.Min(itemsRowListGap, spacingInner)
            m.RowsArea.Top += Math.Max(6.0F, spacingInner * 0.75F)
            m.RowsArea.Bottom -= Math.Max(0.0F, spacingInner * 0.55F + itemsRowListGap)
            m.RowsArea.Left += itemInset
            m.RowsArea.Right -= Math.Max(2.0F, itemInset * 0.42F)

            Dim rowStride As Single = Math.Max(1.0F, m.RowH)
            ' Rows are counted in whole strides, between 1 and 9, and capped at the item count
            ' when there are items; a 200 px rows area with 32 px rows floors 6.25 to 6.
            Dim visibleRows = CInt(Math.Floor(Math.Max(0.0F, m.RowsArea.Height) / rowStride))
            visibleRows = Math.Max(1, visibleRows)
            Dim maxVisibleRow As Integer = 9
            If maxVisibleRow <= 0 Then maxVisibleRow = visibleRows
            visibleRows = Math.Min(visibleRows, maxVisibleRow)
            If m.TotalItems > 0 Then visibleRows = Math.Min(visibleRows, m.TotalItems)
            m.VisibleRows = visibleRows

            ' Uses the unsnapped RowsArea, so the margins above and below the rows survive when
            ' the popup is resized to this height.
            Dim rowsContentHeight As Single = m.VisibleRows * rowStride
            Dim rowListTopBoundary = m.RowsArea.Top - m.Card.Top
            Dim rowListBottomBoundary = m.Card.Bottom - m.RowsArea.Bottom
            m.PreferredHeight = rowsContentHeight + rowListTopBoundary + rowListBottomBoundary

            ' With 20 items and 6 visible rows MaxScroll is 14, the last first-row index that
            ' still shows a full page.
            m.MaxScroll = Math.Max(0, m.TotalItems - m.VisibleRows)
            m.HasScroll = m.MaxScroll > 0
            m.ItemsArea = m.RowsArea

            If m.HasScroll Then
                ' At dpi 1 the track is 10 px wide and ends 8.12 px inside the rows area's right
                ' edge. Items stop 1 px further left, but the items area keeps at least 10 px of
                ' width.
                Dim scrollW As Single = 10.0F * dpi
                Dim scrollInset As Single = 7.0F * dpi
                Dim scrollRight As Single = m.RowsArea.Right - scrollInset - scrollBarW
                Dim scrollLeft As Single = scrollRight - scrollW
                m.ScrollTrack = New SKRect(scrollLeft, m.RowsArea.Top, scrollRight, m.RowsArea.Bottom)
                m.ItemsArea.Right = Math.Max(m.ItemsArea.Left + 10.0F, scrollLeft - scrollBarGap)
            Else
                m.ScrollTrack = SKRect.Empty
            End If

            m.RowsArea = PixelSnap.SnapRectHalf(m.RowsArea)
            m.ItemsArea = PixelSnap.SnapRectHalf(m.ItemsArea)
            If Not m.ScrollTrack.IsEmpty Then m.ScrollTrack = PixelSnap.SnapRectHalf(m.ScrollTrack)
            Return m
        End Function

        ''' <summary>
        ''' Pulls any position into 0..MaxScroll; with no overflow every position becomes 0.
        ''' </summary>
        Public Shared Function ClampScrollRow(scrollRow As Integer, m As Metrics) As Integer
            If m.MaxScroll <= 0 Then Return 0
            If scrollRow < 0 Then Return 0
            If scrollRow > m.MaxScroll Then Return m.MaxScroll
            Return scrollRow
        End Function

        ''' <summary>
        ''' Returns the absolute item index under the point, or -1. With ItemsArea top 10, RowH 32,
        ''' y 80 and scroll row 5, floor(70/32) gives local row 2 and item 7, provided there are
        ''' more than 7 items.
        ''' </summary>
        Public Shared Function HitTestRow(sx As Single, sy As Single, scrollRow As Integer, m As Metrics) As Integer
            If Not m.ItemsArea.Contains(sx, sy) Then Return -1
            Dim rh As Single = Math.Max(1.0F, m.RowH)
            Dim localRow = CInt(Math.Floor((sy - m.ItemsArea.Top) / rh))
            If localRow < 0 OrElse localRow >= m.VisibleRows Then Return -1
            Dim idx = ClampScrollRow(scrollRow, m) + localRow
            If idx < 0 OrElse idx >= m.TotalItems Then Return -1
            Return idx
        End Function

        ''' <summary>
        ''' localRow is not range-checked, so rows beyond VisibleRows fall outside ItemsArea.
        ''' </summary>
        Public Shared Function GetRowRect(localRow As Integer, m As Metrics) As SKRect
            Dim rh As Single = Math.Max(1.0F, m.RowH)
            Dim top As Single = m.ItemsArea.Top + (localRow * rh)
            Dim rect As New SKRect(m.ItemsArea.Left, top, m.ItemsArea.Right, top + rh)
            rect.Left += m.ItemInset
            rect.Right -= m.ItemInset
            Return PixelSnap.SnapRectHalf(rect)
        End Function
    End Class
End Namespace
