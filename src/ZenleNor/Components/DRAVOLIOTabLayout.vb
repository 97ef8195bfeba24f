' Lays out a horizontal tab strip in device pixels and answers hit-test and scroll questions
' against that layout. Compute turns the bounds, dpi, items, a text-measuring delegate and a
' requested scroll offset into one Metrics value: padded strip, optional left and right nav slots,
' the viewport between them, and per-item rects already shifted by the clamped scroll.
' ComputeItemRect, HitIndex, HitNavButton and GetScrollOffsetToRevealItem only read a Metrics
' value. Because item rects already include the scroll shift, a caller must call Compute again
' after changing the scroll offset before hit-testing.
Imports SkiaSharp
Imports ZenleNor.General

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOTabLayout

        ''' <summary>
        ''' Result of one Compute call; a snapshot that goes stale when bounds, items or scroll
        ''' change.
        ''' </summary>
        Friend Structure Metrics
            Friend OuterR As SKRect
            Friend StripR As SKRect
            Friend ViewportR As SKRect

            Friend LeftNavR As SKRect
            Friend RightNavR As SKRect

            Friend PadX As Single
            Friend PadY As Single
            Friend Gap As Single
            Friend ItemInsetX As Single
            Friend ItemInsetY As Single
            Friend ItemMinW As Single
            Friend ItemH As Single
            Friend HairW As Single
            Friend TextPadX As Single

            Friend ViewportW As Single
            Friend ContentW As Single
            Friend MaxScrollOffset As Single
            ''' <summary>
            ''' The requested offset clamped to the range 0 to MaxScrollOffset; every item rect is
            ''' shifted left by this amount.
            ''' </summary>
            Friend EffectiveScrollOffset As Single

            Friend HasOverflow As Boolean
            Friend ShowLeftNav As Boolean
            Friend ShowRightNav As Boolean

            ''' <summary>
            ''' Indexed in parallel with the items list: ItemRects are the inset visual rects, and
            ''' ItemOuterRects are the full slots used for reveal scrolling.
            ''' </summary>
            Public ItemRects() As SKRect
            Public ItemOuterRects() As SKRect
        End Structure

        Friend Shared Function Compute(fullBoundsPx As SKRect, dpi As Single, items As IReadOnlyList(Of Controls.DRAVOLIOTabItem), measureTextWidth As Func(Of String, Single), requestedScrollOffsetPx As Single) As Metrics
            ' Every field is reset, including empty arrays rather than Nothing, so each early
            ' return still yields a value the helper functions can read.
            Dim m As New Metrics
            m.OuterR = SKRect.Empty
            m.StripR = SKRect.Empty
            m.ViewportR = SKRect.Empty
            m.LeftNavR = SKRect.Empty
            m.RightNavR = SKRect.Empty
            m.PadX = 0
            m.PadY = 0
            m.Gap = 0
            m.ItemInsetX = 0
            m.ItemInsetY = 0
            m.ItemMinW = 0
            m.ItemH = 0
            m.HairW = 0
            m.TextPadX = 0
            m.ViewportW = 0
            m.ContentW = 0
            m.MaxScrollOffset = 0
            m.EffectiveScrollOffset = 0
            m.HasOverflow = False
            m.ShowLeftNav = False
            m.ShowRightNav = False
            m.ItemRects = Array.Empty(Of SKRect)()
            m.ItemOuterRects = Array.Empty(Of SKRect)()

            ' Collapsed bounds give all-empty metrics, so HitIndex returns -1 and HitNavButton
            ' returns None.
            If fullBoundsPx.Width <= 1.0F OrElse fullBoundsPx.Height <= 1.0F Then Return m

            Dim dpiSafe As Single = PixelSnap.SafeDpi(dpi)

            m.OuterR = PixelSnap.SnapRectHalf(fullBoundsPx)
            m.PadX = DRAVOLIOTabPremiumVisualPolicy.ResolveRailPaddingX(dpi)
            m.PadY = DRAVOLIOTabPremiumVisualPolicy.ResolveRailPaddingY(dpi)
            m.Gap = DRAVOLIOTabPremiumVisualPolicy.ResolveItemGap(dpi)
            m.ItemInsetX = DRAVOLIOTabPremiumVisualPolicy.ResolveItemInsetX(dpi)
            m.ItemInsetY = DRAVOLIOTabPremiumVisualPolicy.ResolveItemInsetY(dpi)
            m.ItemMinW = DRAVOLIOTabPremiumVisualPolicy.ResolveItemMinWidth(dpi)
            ' Example: an outer height of 40 with PadY 4 gives ItemH 32; the floor of 1 keeps it
            ' positive when padding eats the height.
            m.ItemH = PixelSnap.SnapHalf(Math.Max(1.0F, m.OuterR.Height - m.PadY * 2.0F))
            m.HairW = PixelSnap.SnapHalf(Math.Max(1.0F, 1.0F * dpiSafe))
            m.TextPadX = DRAVOLIOTabPremiumVisualPolicy.ResolveItemTextPadX(dpi)

            '━━ Compute px strip bounds...
            '━━ Deflate the outer bounds by the padding amount (in pixels) to get the strip bounds...
            Dim bStrip As SKRect = m.OuterR
            ' Negative inflate amounts shrink each side, so the strip is PadX narrower on the left
            ' and right and PadY shorter on the top and bottom.
            bStrip.Inflate(-m.PadX, -m.PadY)
            m.StripR = PixelSnap.SnapRectHalf(bStrip)

            ' With nothing to lay out, the viewport is the whole strip, the item arrays stay empty
            ' and no nav slots are reserved.
            If items Is Nothing OrElse items.Count <= 0 OrElse measureTextWidth Is Nothing Then
                m.ViewportR = m.StripR
                m.ViewportW = Math.Max(0.0F, m.StripR.Width)
                Return m
            End If

            Dim itemCount As Integer = items.Count

            '━━ Strategy: This is a three step layout process that accounts for scroll offset, text widths, and available viewport width.

            '━━ Step 1. Compute natural item widths based on text width plus padding, and check if they overflow the available viewport width.
            Dim naturalW() As Single = New Single(0 To itemCount - 1) {}
            Dim naturalTotal As Single = 0.0F

            For i As Integer = 0 To itemCount - 1
                Dim item As Controls.DRAVOLIOTabItem = items(i)
                ' A Nothing item is measured as an empty string, so it still gets a slot of at
                ' least ItemMinW and the indexes stay aligned with items.
                Dim text As String = If(item Is Nothing, String.Empty, item.Text)

                ' Example: a text width of 50, TextPadX 8 and ItemInsetX 4 give 50 + 16 + 8 = 74,
                ' which ItemMinW then raises if it is larger.
                Dim w As Single = Math.Max(0.0F, measureTextWidth(text)) + m.TextPadX * 2.0F + m.ItemInsetX * 2.0F
                w = Math.Max(m.ItemMinW, PixelSnap.SnapHalf(w))
                naturalW(i) = w
                naturalTotal += w
            Next

            ' Gaps sit only between neighbours, so n items need n-1 gaps and a single item needs
            ' none.
            Dim totalGap As Single = m.Gap * Math.Max(0, itemCount - 1)
            Dim stripW As Single = Math.Max(0.0F, m.StripR.Width)

            '━━ Step 2. Allocate space for prev/next nav buttons if needed,
            '━━ then compute the viewport width.

            Dim stripH As Single = m.StripR.Height

            Dim navSlotW As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveNavSlotWidth(stripH, dpi)
            Dim navGap As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveNavGap(dpi)

            Dim totalNaturalWidth As Single = naturalTotal + totalGap
            ' The half-pixel tolerance keeps snapping round-off from triggering overflow when the
            ' items fit exactly.
            If totalNaturalWidth > stripW + 0.5F Then
                '━━ Overflow: reserve left/right nav slots and pack items in a scrollable viewport.
                Dim bVP As SKRect = m.StripR : bVP.Left += navSlotW + navGap : bVP.Right -= navSlotW + navGap
                m.ViewportR = PixelSnap.SnapRectHalf(bVP)
                m.LeftNavR = PixelSnap.SnapRectHalf(New SKRect(m.StripR.Left, m.StripR.Top, m.StripR.Left + navSlotW, m.StripR.Bottom))
                m.RightNavR = PixelSnap.SnapRectHalf(New SKRect(m.StripR.Right - navSlotW, m.StripR.Top, m.StripR.Right, m.StripR.Bottom))
            Else
                '━━ No overflow: items fit; use the full strip as viewport.
                m.ViewportR = m.StripR
                m.LeftNavR = SKRect.Empty
                m.RightNavR = SKRect.Empty
            End If

            m.ViewportW = Math.Max(0.0F, m.ViewportR.Width)

            '━━ Step 3. Compute final item widths.
            '━━ This step determines final item widths and overflow state, which directly affects scrollability and the need for prev/next nav buttons.
            Dim itemW() As Single = New Single(0 To itemCount - 1) {}

            ' This mirrors the earlier test. In the overflow branch the viewport is narrower than
            ' the strip, so this test fails. In the fitting branch the viewport equals the strip,
            ' so it passes.
            If totalNaturalWidth <= m.ViewportW + 0.5F Then
                '━━ No overflow, so spread items evenly across the viewport...
                Dim usableW As Single = m.ViewportW - totalNaturalWidth
                Dim distributableWidth As Single = 0.0F
                If itemCount > 0 Then distributableWidth = usableW / itemCount

                For i As Integer = 0 To itemCount - 1
                    itemW(i) = PixelSnap.SnapHalf(naturalW(i) + distributableWidth)
                Next
            Else
                '━━ Overflow, so items keep their natural widths...
                For i As Integer = 0 To itemCount - 1
                    itemW(i) = naturalW(i)
                Next
            End If

            '━━ Compute other state data...
            Dim contentWidth As Single = totalGap
            For i As Integer = 0 To itemCount - 1
                contentWidth += itemW(i)
            Next

            '━━ Now that we know the content width and viewport width, we can compute the maximum scroll offset
            m.ContentW = PixelSnap.SnapHalf(contentWidth)
            ' When the items fit, content width equals the viewport width apart from snapping, so
            ' this comes out near 0 and HasOverflow stays false.
            m.MaxScrollOffset = Math.Max(0.0F, PixelSnap.SnapHalf(m.ContentW - m.ViewportW))
            m.EffectiveScrollOffset = Clamp(requestedScrollOffsetPx, 0.0F, m.MaxScrollOffset)
            m.HasOverflow = m.MaxScrollOffset > 0.5F
            ' The left button appears once the strip is scrolled more than half a pixel, and the
            ' right button hides once the offset is within half a pixel of the maximum.
            m.ShowLeftNav = m.HasOverflow AndAlso m.EffectiveScrollOffset > 0.5F
            m.ShowRightNav = m.HasOverflow AndAlso m.EffectiveScrollOffset < (m.MaxScrollOffset - 0.5F)

            '━━ Compute item rects (gaps between the items, no padding at the ends)
            Dim outerRs() As SKRect = New SKRect(0 To itemCount - 1) {}
            Dim itemRs() As SKRect = New SKRect(0 To itemCount - 1) {}

            ' Items start left of the viewport by the scroll amount, so rects can extend past
            ' either viewport edge; HitIndex clips them against the viewport.
            Dim startX As Single = m.ViewportR.Left - m.EffectiveScrollOffset

            For i As Integer = 0 To itemCount - 1
                '━━ outerRs(i) is without inset padding (full slot)
                Dim outerR As New SKRect(startX, m.ViewportR.Top, startX + itemW(i), m.ViewportR.Bottom)
                outerR = PixelSnap.SnapRectHalf(outerR)
                outerRs(i) = outerR

                '━━ ...but itemRs(i) is with inset padding (items have padding around them)
                Dim itemR As SKRect = outerR
                ' The visual item rect is shrunk by the inset on every side, leaving the outer
                ' slot edges as spacing around it.
                itemR.Inflate(-m.ItemInsetX, -m.ItemInsetY)
                itemRs(i) = PixelSnap.SnapRectHalf(itemR)

                ' The cursor advances by the unsnapped width plus the gap, so each outer rect is
                ' snapped separately and rounding does not accumulate.
                startX += itemW(i) + m.Gap
            Next

            m.ItemOuterRects = outerRs
            m.ItemRects = itemRs

            Return m

        End Function

        ''' <summary>
        ''' A bounds-checked lookup: a bad index or missing array yields SKRect.Empty instead of
        ''' throwing.
        ''' </summary>
        Friend Shared Function ComputeItemRect(lay As Metrics, index As Integer) As SKRect
            If lay.ItemRects Is Nothing Then Return SKRect.Empty
            If index < 0 OrElse index >= lay.ItemRects.Length Then Return SKRect.Empty
            Return lay.ItemRects(index)
        End Function

        ''' <summary>
        ''' Returns the first item whose visible part contains the point. A point in a nav slot, a
        ''' gap or an inset margin gives -1.
        ''' </summary>
        Friend Shared Function HitIndex(lay As Metrics, ptPx As SKPoint) As Integer
            If lay.ItemRects Is Nothing OrElse lay.ItemRects.Length <= 0 Then Return -1
            If lay.ViewportR.IsEmpty Then Return -1
            If Not lay.ViewportR.Contains(ptPx.X, ptPx.Y) Then Return -1

            For i As Integer = 0 To lay.ItemRects.Length - 1
                ' Clipping to the viewport stops a partly scrolled-out item from catching clicks
                ' that land over the nav slots.
                Dim visibleR As SKRect = Intersect(lay.ItemRects(i), lay.ViewportR)
                If visibleR.Width > 0.5F AndAlso visibleR.Height > 0.5F AndAlso visibleR.Contains(ptPx.X, ptPx.Y) Then Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' A button is hit only while it is shown, so a hidden left button at offset 0 never
        ''' reports a click.
        ''' </summary>
        Friend Shared Function HitNavButton(lay As Metrics, ptPx As SKPoint) As DRAVOLIOTabNavButtonKind
            If Not lay.HasOverflow Then Return DRAVOLIOTabNavButtonKind.None
            If lay.ShowLeftNav AndAlso Not lay.LeftNavR.IsEmpty AndAlso lay.LeftNavR.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOTabNavButtonKind.LeftButton
            If lay.ShowRightNav AndAlso Not lay.RightNavR.IsEmpty AndAlso lay.RightNavR.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOTabNavButtonKind.RightButton
            Return DRAVOLIOTabNavButtonKind.None
        End Function

        ''' <summary>
        ''' Returns the scroll offset that brings an item's outer slot inside the viewport, or the
        ''' current offset when no move is needed or the input is invalid.
        ''' </summary>
        Friend Shared Function GetScrollOffsetToRevealItem(lay As Metrics, index As Integer) As Single
            If lay.ItemOuterRects Is Nothing Then Return lay.EffectiveScrollOffset
            If index < 0 OrElse index >= lay.ItemOuterRects.Length Then Return lay.EffectiveScrollOffset
            If lay.ViewportR.IsEmpty Then Return lay.EffectiveScrollOffset

            ' This rect already includes the current scroll, so the distance it lies outside the
            ' viewport is added directly to EffectiveScrollOffset.
            Dim r As SKRect = lay.ItemOuterRects(index)

            Dim scrollTarget As Single = lay.EffectiveScrollOffset
            Dim revealMarginPx As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveRevealMarginPx(lay.HairW)
            Dim vpLeft As Single = lay.ViewportR.Left + revealMarginPx
            Dim vpRight As Single = lay.ViewportR.Right - revealMarginPx

            ' Example: a viewport left of 30 with a margin of 2 and a slot left of 10 lowers the
            ' target by 22. The left case is checked first, so an item wider than the viewport is
            ' aligned to its left edge.
            If r.Left < vpLeft Then
                scrollTarget -= (vpLeft - r.Left)
            ElseIf r.Right > vpRight Then
                scrollTarget += (r.Right - vpRight)
            End If

            ' Clamping keeps the first and last items from scrolling past the content ends even
            ' after the margin is added.
            Return Clamp(scrollTarget, 0.0F, lay.MaxScrollOffset)
        End Function

        ''' <summary>
        ''' Edges that only touch count as no overlap and give SKRect.Empty.
        ''' </summary>
        Private Shared Function Intersect(a As SKRect, b As SKRect) As SKRect
            Dim l As Single = Math.Max(a.Left, b.Left)
            Dim t As Single = Math.Max(a.Top, b.Top)
            Dim r As Single = Math.Min(a.Right, b.Right)
            Dim btm As Single = Math.Min(a.Bottom, b.Bottom)

            If r <= l OrElse btm <= t Then Return SKRect.Empty
            Return New SKRect(l, t, r, btm)
        End Function

        ''' <summary>
        ''' The minimum is tested first, so if min exceeded max the result would be min;
        ''' MaxScrollOffset is floored at 0, so callers here always pass min ≤ max.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

    End Class

End Namespace
