Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace JalriRex.Components
    ''' <summary>
    ''' Shared geometry engine for SelectorItem and Category popup.
    ''' 
    ''' Key goals:
    ''' - DPI-aware sizing (bigger on 4K/8K, still top-class on 1080p).
    ''' - Premium-but-sane grouping: subtle outer padding taken from PaddingPx.
    ''' - SegmentedControl reserves safe space under the title; list region never overlaps it.
    ''' - Top anchor: when there's free space (filtered list / large height), the first row starts closer
    '''   to the title (smaller gap) for a premium "docked" look, without forcing bottom alignment.
    ''' 
    ''' Sizing knobs:
    ''' - The same sizing knobs as the category popup (min/pref/max row height,
    '''   content side padding, plus "top anchor" knobs).
    ''' - All tunables are Properties (PascalCase), consistent with SelectorItem.
    ''' </summary>
    Friend NotInheritable Class SelectorItemLayout

        ' ============================================================
        ' Tunables
        ' These are PROPERTIES so SelectorItem can set them.
        ' ============================================================

        ''' <summary>Outer padding inside the card (px). 0 disables it.</summary>
        Public Property PaddingPx As Single = 0.0F

        ''' <summary>Title band height (px). 0 or less uses the 40dp default.</summary>
        Public Property TitleHeightPx As Single = 0.0F

        ''' <summary>Desired gap between rows (dp). Final value is DPI-snapped and clamped.</summary>
        Public Property GapDp As Single = 6.0F

        ''' <summary>Preferred row height (dp) for 1080p baseline; DPI-aware, then clamped by Min/Max.</summary>
        Public Property PrefRowDp As Single = 42.0F

        ''' <summary>Minimum row height (dp). Ensures rows never get visually "squished".</summary>
        Public Property MinRowDp As Single = 36.0F

        ''' <summary>Maximum row height (dp). Prevents oversized premium look on 4K.</summary>
        Public Property MaxRowDp As Single = 50.0F

        ''' <summary>
        ''' Secondary safety floor (dp) for left/right content padding derived from caller's contentPadXLogical.
        ''' Keeps things slightly more premium even if Padding is small.
        ''' </summary>
        Public Property ContentPadMinDp As Single = 12.0F

        ''' <summary>
        ''' Enables the "top anchor" behavior (premium docked look when free space exists).
        ''' </summary>
        Public Property TopAnchorEnabled As Boolean = True

        ''' <summary>
        ''' Minimum pixel spacer for top anchor (dp).
        ''' It is an adaptive floor.
        ''' </summary>
        Public Property TopAnchorMinDp As Single = 2.0F

        ''' <summary>
        ''' Maximum pixel top anchor (dp). Prevents it being too big on 4K.
        ''' </summary>
        Public Property TopAnchorMaxDp As Single = 8.0F

        ''' <summary>
        ''' Top anchor "share" of row height (fraction of RowH).
        ''' Smaller -> tighter to title; larger -> more docked but more space.
        ''' </summary>
        Public Property TopAnchorRowFactor As Single = 0.18F

        ''' <summary>
        ''' Fraction of free space contributing to the top anchor (0..1).
        ''' Higher -> more noticeable docking when there are many/filtered rows.
        ''' </summary>
        Public Property TopAnchorFreeSpaceFactor As Single = 0.16F

        ''' <summary>
        ''' Hard cap: top anchor never exceeds this share of listHeight.
        ''' </summary>
        Public Property TopAnchorMaxShareOfList As Single = 0.12F

        ''' <summary>
        ''' Computes a consistent set of geometry for both SelectorItem and SelectorCategoryPopup.
        ''' All rectangles are half-pixel snapped to avoid blur/seams.
        ''' </summary>
        Friend Structure Metrics
            ''' <summary>Outer card rect (full drawing bounds, snapped)</summary>
            Public CardR As SKRect

            ''' <summary>Inner card rect (after padding, snapped)</summary>
            Public InnerR As SKRect

            ''' <summary>Title band rect (top part, snapped)</summary>
            Public TitleR As SKRect

            ''' <summary>SegmentedControl rect (only filled when it fits).</summary>
            Public SegmentedControlR As SKRect

            ''' <summary>Safe area for the rows list.</summary>
            Public ListR As SKRect

            ''' <summary>Row height in px (DPI-aware, clamped by Min/Max row height).</summary>
            Public RowH As Single

            ''' <summary>Gap in px (clamped between 1dp and 6dp).</summary>
            Public Gap As Single

            ''' <summary>Stride = RowH + Gap.</summary>
            Public Stride As Single

            ''' <summary>Left/right padding used for text/icon placement, in pixels.</summary>
            Public XPad As Single

            ''' <summary>Row inset in X (to avoid rows touching card edges), in pixels.</summary>
            Public RowInsetX As Single

            ''' <summary>Row inset in Y (subtle separation), in pixels.</summary>
            Public RowInsetY As Single

            ''' <summary>Icon box size in pixels (scaled for premium alignment).</summary>
            Public IconBox As Single

            ''' <summary>Icon inset inside icon box, in pixels.</summary>
            Public IconInset As Single

            ''' <summary>Badge height in pixels (scaled, clamped).</summary>
            Public BadgeH As Single

            ''' <summary>Gap between icon and text block, in pixels.</summary>
            Public TextGap As Single

            ''' <summary>Hairline stroke width (at least 1px).</summary>
            Public HairW As Single

            ''' <summary>Scroll strip width when scrollbar fallback is enabled.</summary>
            Public ScrollStripW As Single

            ''' <summary>Gap between scroll strip and content when fallback is enabled.</summary>
            Public ScrollStripGap As Single

            ''' <summary>
            ''' Total list content height (px) given computed row height and gap.
            ''' Used for anchoring decisions (center / top-anchor / bottom-anchor).
            ''' </summary>
            Public ContentH As Single

            ''' <summary>
            ''' Pixel spacer producing the top-anchor look when free space exists.
            ''' Adaptive (not fixed 3dp), but premium-subtle and predictable.
            ''' </summary>
            Public TopSpacer As Single

            ''' <summary>
            ''' Scale factor for row content (icon, badge, texts).
            ''' Provides a premium "card size" feeling without assuming a DPI tier.
            ''' </summary>
            Public ContentScale As Single
        End Structure

        ''' <summary>
        ''' Computes metrics for a card with a reserved SegmentedControl band.
        ''' fullBoundsPx should be the full drawing bounds in pixels (already snapped).
        ''' dpi should be DeviceDpi (best DPI source for consistent physical sizing).
        ''' </summary>
        Friend Function Compute(fullBoundsPx As SKRect,
                                dpi As Single,
                                itemCount As Integer,
                                contentPadXLogical As Single,
                                SegmentedControlHeightPx As Single) As Metrics

            ' Every field is set explicitly so the early returns below hand back a fully defined
            ' value. Metrics is a Structure, so each caller gets its own copy.
            Dim m As New Metrics

            ' Sensible defaults (avoid garbage)
            m.CardR = fullBoundsPx
            m.InnerR = SKRect.Empty
            m.TitleR = SKRect.Empty
            m.SegmentedControlR = SKRect.Empty
            m.ListR = SKRect.Empty

            m.RowH = 0.0F
            m.Gap = 0.0F
            m.Stride = 0.0F
            m.XPad = 0.0F

            m.RowInsetX = 0.0F
            m.RowInsetY = 0.0F

            m.IconBox = 0.0F
            m.IconInset = 0.0F
            m.BadgeH = 0.0F
            m.TextGap = 0.0F

            m.HairW = 0.0F
            m.ScrollStripW = 0.0F
            m.ScrollStripGap = 0.0F

            m.ContentH = 0.0F
            m.TopSpacer = 0.0F

            ' ContentScale starts at 1 rather than 0, so metrics from the early returns still give
            ' a neutral content scale.
            m.ContentScale = 1.0F

            ' Bounds that are empty or at most 1px in either direction return with CardR unsnapped
            ' and every other rect empty and every size zero.
            If fullBoundsPx.IsEmpty OrElse fullBoundsPx.Width <= 1.0F OrElse fullBoundsPx.Height <= 1.0F Then
                Return m
            End If

            ' The dpi argument is used directly as the dp-to-px multiplier. Zero, negative, NaN or
            ' infinite values fall back to 1.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            Dim s As Single = dpi

            ' === Snap card bounds first (avoid seams when card is inside panels) ===
            m.CardR = SnapRectHalf(fullBoundsPx)

            ' === Subtle outer padding inside the card (premium breathing room) ===
            Dim rawPad As Single = QuantizeHalf(Math.Max(0.0F, PaddingPx))
            Dim innerR As SKRect = m.CardR
            ' Inflating by a negative pad shrinks each side by rawPad. A pad larger than half the
            ' card leaves an inverted rect with negative height, which the height check below
            ' treats as no room.
            If rawPad > 0.0F Then innerR.Inflate(-rawPad, -rawPad)
            m.InnerR = SnapRectHalf(innerR)

            ' === Hairline stroke width (at least 1px, scaled) ===
            m.HairW = QuantizeHalf(Math.Max(1.0F, 1.0F * s))

            ' === Title band height (caller decides; we just keep it healthy) ===
            Dim titleH As Single = If(TitleHeightPx > 0.0F, TitleHeightPx, 40.0F * s)
            ' Any title height, from the caller or the default, is forced into 32..52 dp. At s =
            ' 1.5 the default is 60px, and a caller value of 100px becomes 78px.
            titleH = QuantizeHalf(ClampSingle(titleH, 32.0F * s, 52.0F * s))

            ' If there's no vertical space, collapse gracefully
            If m.InnerR.Height <= (titleH + 20.0F * s) Then
                ' Collapse case: the title takes the whole inner rect and the list stays empty.
                ' RowH, Gap and Stride stay zero, and the row helpers rely on the empty ListR to
                ' bail out before using them.
                m.TitleR = m.InnerR
                m.SegmentedControlR = SKRect.Empty
                m.ListR = SKRect.Empty
                Return m
            End If

            ' TitleR belongs to innerR (not card bottom)
            m.TitleR = SnapRectHalf(New SKRect(m.InnerR.Left, m.InnerR.Top, m.InnerR.Right, m.InnerR.Top + titleH))

            ' SegmentedControlR vs ListR boundary (reserved + safe)
            Dim controlTopGap As Single = QuantizeHalf(6.0F * s)
            ' The control height is taken as pixels and is not scaled by s.
            Dim controlH As Single = QuantizeHalf(Math.Max(0.0F, SegmentedControlHeightPx))

            ' Reserve SegmentedControl band only if it actually fits with safe space
            If controlH > 0.0F AndAlso m.InnerR.Height >= (titleH + controlTopGap + controlH + 20.0F * s) Then
                ' The fit test covers one gap but the list also takes a second gap below the
                ' control. The list is therefore only guaranteed about 20dp minus 6dp, roughly
                ' 14dp.
                Dim controlTop As Single = m.TitleR.Bottom + controlTopGap
                Dim controlBottom As Single = controlTop + controlH

                m.SegmentedControlR = SnapRectHalf(New SKRect(m.InnerR.Left, controlTop, m.InnerR.Right, controlBottom))

                Dim listTop As Single = controlBottom + controlTopGap
                ' The list runs to the inner bottom with no bottom gap.
                m.ListR = SnapRectHalf(New SKRect(m.InnerR.Left, listTop, m.InnerR.Right, m.InnerR.Bottom))
            Else
                ' No SegmentedControl reserved: list can use the space immediately under the title
                m.SegmentedControlR = SKRect.Empty
                ' Without a control band the list starts directly at the title bottom, with no
                ' gap.
                m.ListR = SnapRectHalf(New SKRect(m.InnerR.Left, m.TitleR.Bottom, m.InnerR.Right, m.InnerR.Bottom))
            End If

            ' === Horizontal padding (XPad) used for text/icons ===
            ' Robust XPad sizing:
            ' - Use caller's logical pad (usually Padding-derived), but protect with a DPI-aware floor.
            ' - Keep it subtle (prevents cramped icons) without eating too much horizontal space.
            m.XPad = QuantizeHalf(Math.Max(ContentPadMinDp * s, contentPadXLogical * s))
            ' === Row metrics (DPI-aware + clamped + robust across 1080p/2K/4K/8K) ===

            ' Gap: dp -> px, then clamp (prevents 0 gap in weird DPI edge-cases).
            ' Keep them clamped so Stride never collapses on low DPI edge cases.
            m.Gap = QuantizeHalf(ClampSingle(GapDp * s, 1.0F * s, 6.0F * s))

            ' Row height: preferred dp -> px, then clamped.
            m.RowH = QuantizeHalf(ClampSingle(PrefRowDp * s, MinRowDp * s, MaxRowDp * s))
            ' RowH and Gap are already half-pixel values, so their sum needs no further rounding.
            ' At s = 1: 42 + 6 = 48; at s = 1.5: 63 + 9 = 72. Gap is capped at 6dp, so a larger
            ' GapDp has no effect.
            m.Stride = QuantizeHalf(m.RowH + m.Gap)

            ' ===== Content height =====
            ' Content height for Nth rows: rows + gap between them.
            If itemCount > 0 Then
                ' This is n rows plus n - 1 gaps, which equals n * Stride - Gap. For 5 rows at s =
                ' 1: 5 * 42 + 4 * 6 = 234. A negative itemCount gives 0.
                m.ContentH = QuantizeHalf(m.RowH * CSng(itemCount) + m.Gap * CSng(Math.Max(0, itemCount - 1)))
            Else
                m.ContentH = 0.0F
            End If

            ' Top anchor spacer (pixels). Uses list metrics upfront (no guessing in rendering),
            ' so the "docked" premium effect stays consistent on every DPI.
            m.TopSpacer = ComputeTopAnchorSpacer(m.ListR.Height, m.ContentH, m.RowH, s,
                                                 TopAnchorEnabled,
                                                 TopAnchorMinDp,
                                                 TopAnchorMaxDp,
                                                 TopAnchorRowFactor,
                                                 TopAnchorFreeSpaceFactor,
                                                 TopAnchorMaxShareOfList)

            ' Row insets must stay subtle, but on 4K they should not look "glued".
            ' (Those are already dp-clamped.)
            m.RowInsetX = QuantizeHalf(ClampSingle(m.RowH * 0.060F, 5.0F * s, 9.0F * s))
            ' At s = 1 with RowH 42: 42 * 0.06 = 2.52 clamps to 5 for X, and 42 * 0.045 = 1.89
            ' clamps to 2 for Y. The insets shrink the drawn row, but hit-testing still uses the
            ' full RowH band.
            m.RowInsetY = QuantizeHalf(ClampSingle(m.RowH * 0.045F, 2.0F * s, 4.0F * s))

            ' ===== Content scale (premium "card size" feeling) =====
            ' Ramps from 1.05 at 36dp row height up to 1.10 at 50dp.
            Dim rowDp As Single = (m.RowH / s)
            ' The ramp constants are fixed and not tied to MinRowDp/MaxRowDp. After a full layout
            ' the scale always stays within 1.05..1.10. For a 42dp row: 1.05 + 6 / 14 * 0.05 ≈
            ' 1.071.
            m.ContentScale = ClampSingle(1.05F + ((rowDp - 36.0F) / 14.0F) * 0.05F, 1.05F, 1.10F)

            ' === Icon sizing: premium alignment to text, DPI-aware and row-proportional ===
            m.IconBox = QuantizeHalf(ClampSingle(m.RowH * (0.82F * m.ContentScale), 24.0F * s, Math.Min(40.0F * s, m.RowH * 0.9F)))
            ' At s = 1 with RowH 42: the icon box is 42 * 0.82 * 1.071 ≈ 36.9, rounded to 37. The
            ' inset is 37 * 0.14 = 5.18, clamped to 5.
            m.IconInset = QuantizeHalf(ClampSingle(m.IconBox * 0.14F, 1.5F * s, 5.0F * s))

            ' Badge height: scaled, clamped, aligned with premium control height.
            m.BadgeH = QuantizeHalf(ClampSingle(m.RowH * (0.40F * m.ContentScale), 16.0F * s, 26.0F * s))

            ' Icon-to-text gap: bigger on 4K for consistent perceived separation.
            m.TextGap = QuantizeHalf(10.0F * s)

            ' Scroll strip (only used when fallback is enabled by caller)
            m.ScrollStripW = QuantizeHalf(ClampSingle(14.0F * s, 12.0F * s, 18.0F * s))
            ' For any positive s both clamps resolve to 14 * s and 8 * s, rounded to half pixels.
            m.ScrollStripGap = QuantizeHalf(ClampSingle(8.0F * s, 6.0F * s, 12.0F * s))
            Return m
        End Function

        ' ============================================================
        ' Top anchor math
        ' - Returns a pixel spacer that is:
        '   - Bigger when there is lots of free space (e.g., filtered list, short content)
        '   - Smaller when content almost fills the list (most screens)
        '   - Clamped by MinDp/MaxDp and by MaxShareOfList
        ' ============================================================
        Private Shared Function ComputeTopAnchorSpacer(listHeightPx As Single,
                                                       contentHeightPx As Single,
                                                       rowHeightPx As Single,
                                                       dpi As Single,
                                                       enabled As Boolean,
                                                       minDp As Single,
                                                       maxDp As Single,
                                                       rowFactor As Single,
                                                       freeSpaceFactor As Single,
                                                       maxShareOfList As Single) As Single

            ' A spacer of zero is returned when the feature is off, the list is under 2px, there
            ' are no rows, or the content fills or overflows the list.
            If enabled = False Then Return 0.0F
            If listHeightPx <= 1.0F Then Return 0.0F
            If contentHeightPx <= 0.0F Then Return 0.0F

            Dim free As Single = Math.Max(0.0F, listHeightPx - contentHeightPx)
            If free <= 0.0F Then Return 0.0F

            Dim s As Single = If(dpi > 0.0F, dpi, 1.0F)

            ' maxPx is never below minPx, even when TopAnchorMaxDp < TopAnchorMinDp.
            Dim minPx As Single = Math.Max(0.0F, minDp * s)
            Dim maxPx As Single = Math.Max(minPx, maxDp * s)

            ' Row-based cap and free-space-based cap
            Dim byRow As Single = rowHeightPx * Math.Max(0.0F, rowFactor)
            ' Worked example at s = 1, list 300, content 234, RowH 42, default factors. Free space
            ' is 66. byRow = 7.56, byFree = 10.56 and byShare = 36, so the candidate is 7.56 and
            ' the result rounds to 7.5.
            Dim byFree As Single = free * Math.Max(0.0F, freeSpaceFactor)

            ' Absolute share cap (prevents weirdness on tiny heights)
            Dim byShare As Single = listHeightPx * ClampSingle(maxShareOfList, 0.0F, 1.0F)

            ' Primary candidate (looks premium, but never silly).
            Dim candidate As Single = Math.Min(byRow, maxPx)

            ' Hard caps first (do not allow the anchor to exceed row scale or list share).
            candidate = Math.Min(candidate, byShare)

            ' Free-space cap (byFree plus the minimum), then the minimum as a floor.
            candidate = Math.Min(candidate, byFree + minPx)
            ' The minimum floor can lift the candidate above byShare. After this point only the
            ' free space can pull it back down.
            candidate = Math.Max(minPx, candidate)

            ' Clamp + final safety: never exceed free space.
            Dim v As Single = ClampSingle(Math.Min(free, candidate), 0.0F, Math.Min(free, maxPx))
            ' With only 1px free, the result is 1 even though minPx is 2, because free space wins
            ' over the floor. Rounding happens after the clamp, so the result can exceed free
            ' space by up to a quarter pixel.
            Return QuantizeHalf(v)
        End Function

        ''' <summary>
        ''' The low bound is tested first. When lo &gt; hi, values below lo return lo and values
        ''' above hi return hi. A NaN input fails both tests and comes back unchanged.
        ''' </summary>
        Private Shared Function ClampSingle(v As Single, lo As Single, hi As Single) As Single
            If v < lo Then
                Return lo
            ElseIf v > hi Then
                Return hi
            Else
                Return v
            End If
        End Function

        Private Shared Function QuantizeHalf(v As Single) As Single
            ' Rounds to the nearest 0.5. Math.Round uses banker's rounding on the doubled value.
            ' For example, 20.3 becomes 20.5, 1.25 becomes 1.0 and 1.75 becomes 2.0.
            Return CSng(Math.Round(CDbl(v * 2.0F)) / 2.0R)
        End Function

        Private Shared Function SnapRectHalf(r As SKRect) As SKRect
            ' Each edge is snapped on its own, so width and height can shift by up to 1px.
            ' Inverted rects are not normalized.
            Return New SKRect(
            QuantizeHalf(r.Left),
            QuantizeHalf(r.Top),
            QuantizeHalf(r.Right),
            QuantizeHalf(r.Bottom))
        End Function

        ' ============================================================
        ' Shared row-geometry helpers (so scroll + hit-test NEVER drift apart)
        ' - Both SelectorItem and SelectorCategoryPopup can call these.
        ' - These depend ONLY on metrics + scroll offset + optional horizontal shift.
        ' ============================================================

        ''' <summary>
        ''' Returns the RAW (before clipping/snapping) category row rect for a given index,
        ''' computed from SelectorItemLayout metrics. This is the single source of truth used by:
        ''' - OnMouseMove hit-testing (through the caller's own join logic)
        ''' - EnsureCategoryVisible() scroll-into-view
        ''' </summary>
        ''' <param name="lay">Computed metrics (must be valid)</param>
        ''' <param name="index">Row index in the category list</param>
        ''' <param name="scrollOffset">Current scroll offset in pixels (>= 0)</param>
        ''' <param name="contentShiftX">Optional X shift for content row (e.g., scrollbar fallback apparent shift).</param>
        ''' <param name="needScroll">Scrollbar mode flag (matches popup behavior).</param>
        ''' <returns>Raw row rect (pixel-aligned), or SKRect.Empty if invalid.</returns>
        Friend Shared Function ComputeCategoryRawRect(lay As Metrics,
                              index As Integer,
                              scrollOffset As Single,
                              contentShiftX As Single,
                              needScroll As Boolean) As SKRect

            ' An empty ListR also covers metrics from the early returns, where RowH and Stride are
            ' zero.
            If lay.ListR.IsEmpty Then Return SKRect.Empty
            ' No upper bound is applied here. Indexes past the item count still yield rects if
            ' they fall inside the list, so the caller must bound the index.
            If index < 0 Then Return SKRect.Empty

            ' IMPORTANT: Keep the same topSpacer logic as the popup draw.
            ' When scrollbar is active (needScroll = True), we do NOT add the spacer.
            Dim baseTop As Single = lay.ListR.Top + If(needScroll, 0.0F, lay.TopSpacer)

            ' A negative scroll offset is treated as 0, the same way HitCategoryIndex treats it.
            Dim off As Single = Math.Max(0.0F, scrollOffset)
            ' With ListR.Top 100, TopSpacer 7.5, no scroll and Stride 48, index 3 gives top 251.5
            ' and bottom 293.5.
            Dim top As Single = baseTop + CSng(index) * lay.Stride - off
            Dim bottom As Single = top + lay.RowH

            ' Quick cull vs list bounds (keeps cost ultra-low)
            If bottom < lay.ListR.Top Then Return SKRect.Empty
            ' Only rows entirely outside the list are dropped. Partly visible rows are returned
            ' unclipped and may extend past ListR.
            If top > lay.ListR.Bottom Then Return SKRect.Empty

            ' contentShiftX moves only the left edge. The right edge stays at ListR.Right, so a
            ' positive shift narrows the row.
            Dim r As New SKRect(lay.ListR.Left + contentShiftX, top, lay.ListR.Right, bottom)
            ' The inset is applied after culling, so culling uses the full RowH band.
            r.Inflate(-lay.RowInsetX, -lay.RowInsetY)

            ' Snap in the same way the popup does (half-pixel stability)
            Return SnapRectHalf(r)
        End Function

        ''' <summary>
        ''' Hit-tests a category index at pixel point using the SAME scroll + topSpacer logic.
        ''' This helper intentionally mirrors SelectorCategoryPopup.OnMouseMove math:
        '''   topSpacer is NOT applied when needScroll = True.
        ''' </summary>
        Friend Shared Function HitCategoryIndex(lay As Metrics,
                                                ptPx As SKPoint,
                                                scrollOffset As Single,
                                                count As Integer,
                                                needScroll As Boolean) As Integer

            If count <= 0 Then Return -1
            If lay.ListR.IsEmpty Then Return -1
            ' Points outside the list return -1, which also excludes the unclipped overhang of
            ' partly visible rows.
            If lay.ListR.Contains(ptPx.X, ptPx.Y) = False Then Return -1

            ' This must match the baseTop formula in ComputeCategoryRawRect exactly, or hits drift
            ' from the drawn rows.
            Dim baseTop As Single = lay.ListR.Top + If(needScroll, 0.0F, lay.TopSpacer)

            ' contentY is the distance from the first row's top in content coordinates.
            Dim contentY As Single = (ptPx.Y - baseTop) + Math.Max(0.0F, scrollOffset)
            If contentY < 0.0F Then Return -1

            ' For example, contentY = 160 with Stride 48 gives index 3.
            Dim idx As Integer = CInt(Math.Floor(contentY / lay.Stride))
            If idx < 0 OrElse idx >= count Then Return -1

            ' Soft guard: require being inside the row vertical pixel band (no gaps).
            ' NOTE: We reproduce RawRect math with contentShiftX ignored (horizontal shift doesn't affect Y),
            ' but we must preserve baseTop exactly (including topSpacer rule).
            Dim off As Single = Math.Max(0.0F, scrollOffset)
            Dim rowTop As Single = baseTop + CSng(idx) * lay.Stride - off
            Dim rowBottom As Single = rowTop + lay.RowH
            ' Points in the gap between rows return -1. With Stride 48 and RowH 42, contentY = 190 falls
            ' in row 3's trailing gap (144..186). Y equal to rowBottom still counts as a hit, and
            ' X is checked only against ListR.
            If ptPx.Y < rowTop OrElse ptPx.Y > rowBottom Then Return -1

            Return idx
        End Function

    End Class

End Namespace
