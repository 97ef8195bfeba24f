' Draws a vertical list of keyed navigation items on a card surface, with a header summary chip, a
' scrolling item viewport and a footer, and turns clicks, wheel notches and navigation keys into
' one selected index. Items are kept in _items in insertion order. Each Render builds a responsive
' layout plan, rebuilds _hits from the item rectangles it paints, and records the viewport size in
' _lastVisibleCount, which the pointer, wheel and keyboard handlers then read. Selection changes
' go through SetSelectedIndex, which adjusts _topIndex to keep the selection in view and raises
' SelectedItemChanged; item list changes raise NavigationRailChanged.
Imports System.Collections.ObjectModel
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Visual side navigation rail for app chrome. It owns navigation presence
    ''' and selection state only; app code still owns routing, page visibility,
    ''' content, and business behavior.
    ''' </summary>
    Public NotInheritable Class DRAVOLIONavigationRail
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Per-item data. Key is fixed once created and is what FindItemIndex matches on. AddItem
        ''' normalizes Label, Glyph and Badge before they are stored here, so drawing code can read
        ''' them without null checks.
        ''' </summary>
        Private NotInheritable Class NavigationRailItemState
            Friend Sub New(key As String, label As String, glyph As String, badge As String)
                Me.Key = key
                Me.Label = label
                Me.Glyph = glyph
                Me.Badge = badge
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Label As String
            Friend Property Glyph As String
            Friend Property Badge As String
        End Class

        ''' <summary>
        ''' Pixel rectangle of one item as painted in the most recent frame, paired with that item's
        ''' index into _items. HitTest scans these, so pointer input always matches what was last
        ''' drawn, not the current list.
        ''' </summary>
        Private NotInheritable Class NavigationRailHit
            Friend Sub New(index As Integer, rect As SKRect)
                Me.Index = index
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property Rect As SKRect
        End Class

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. It is handed to the card
        ''' surface painter in Render.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIONavigationRail))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter
        Private ReadOnly _items As New List(Of NavigationRailItemState)
        ''' <summary>
        ''' Cleared at the start of each item pass and filled in draw order by DrawItem.
        ''' </summary>
        Private ReadOnly _hits As New List(Of NavigationRailHit)

        Private _title As String = "Navigation"
        ''' <summary>
        ''' -1 means nothing is selected. Otherwise this is an index into _items, kept in range by
        ''' NormalizeSelection and SetSelectedIndex.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Index under the pointer, or -1. Only OnMouseMove and OnMouseLeave change it, and
        ''' DrawItem reads it for the hover fill.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Index that received the accepted button-down, or -1. OnMouseUp compares against it so
        ''' that a press and a release on the same item count as a click.
        ''' </summary>
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Index of the first item drawn in the viewport. Wheel scrolling and selection changes
        ''' move it, and it stays within 0..ResolveItemViewportMaxTop().
        ''' </summary>
        Private _topIndex As Integer
        Private _isCompact As Boolean
        ''' <summary>
        ''' Content and items rectangles from the last render, in pixels. They are used for
        ''' mouse-down containment and wheel targeting between paints.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        Private _itemsRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Starts at the plan's maximum so paging keys and scroll checks have a count before the
        ''' first paint. The first paint that computes a different count re-centres the viewport on
        ''' the selection.
        ''' </summary>
        Private _lastVisibleCount As Integer = NavigationRailTokens.MaxVisibleItems
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Assigns the field directly instead of going through Title, so a new instance requests no
        ''' layout refresh and repaint.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIONavigationRail
            Return New DRAVOLIONavigationRail() With {
                ._title = DRAVOLIONavigationRailPolicy.NormalizeTitle(title)
            }
        End Function

        Public Event NavigationRailChanged As EventHandler
        Public Event SelectedItemChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalizes before the ordinal comparison, so assigning a value that normalizes
                ' to the current title does nothing.
                Dim normalized = DRAVOLIONavigationRailPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Exit Property
                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIONavigationRail.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property IsCompact As Boolean
            Get
                Return _isCompact
            End Get
            Set(value As Boolean)
                ' Compact mode changes both the preferred and the minimum width in
                ' MeasureIntrinsicSize, so a layout refresh is requested before the repaint.
                If _isCompact = value Then Exit Property
                _isCompact = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIONavigationRail.IsCompact")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string when there is no selection, including after ClearItems.
        ''' </summary>
        Public ReadOnly Property SelectedItemKey As String
            Get
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return String.Empty
                Return _items(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' The header chip text comes from the policy, using the item count and the
                ' selected index (possibly -1).
                Return DRAVOLIONavigationRailPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Copies the keys into a new list and wraps it read-only. Later AddItem or ClearItems
        ''' calls do not change a list that was already returned.
        ''' </summary>
        Public Function GetItemKeys() As IReadOnlyList(Of String)
            Dim keys As New List(Of String)()
            For Each item In _items
                keys.Add(item.Key)
            Next
            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        ''' <summary>
        ''' Appends an item and returns the rail for chaining. It returns without change when the
        ''' MaxItems cap is reached or when the normalized key already exists, and neither case
        ''' raises an event.
        ''' </summary>
        Public Function AddItem(itemKey As String,
                                label As String,
                                Optional badgeText As String = Nothing,
                                Optional glyphText As String = Nothing) As DRAVOLIONavigationRail
            If _items.Count >= NavigationRailTokens.MaxItems Then Return Me

            ' A missing key is normalized with the "nav" prefix and the 1-based position this item
            ' would take, for example 3 when two items already exist.
            Dim key = DRAVOLIONavigationRailPolicy.NormalizeKey(itemKey, "nav", _items.Count + 1)
            ' Duplicate detection runs on the normalized key with ordinal comparison, so keys
            ' differing only in case are distinct.
            If FindItemIndex(key) >= 0 Then Return Me

            Dim normalizedLabel = DRAVOLIONavigationRailPolicy.NormalizeLabel(label)
            _items.Add(New NavigationRailItemState(
                key,
                normalizedLabel,
                DRAVOLIONavigationRailPolicy.NormalizeGlyph(glyphText, normalizedLabel),
                DRAVOLIONavigationRailPolicy.NormalizeBadge(badgeText)))
            ' The first item added becomes selected by setting the field directly. Only
            ' NavigationRailChanged is raised here, not SelectedItemChanged.
            If _selectedIndex < 0 Then _selectedIndex = 0
            ' Clamps the selection and _topIndex against the new count before the layout refresh
            ' and repaint.
            NormalizeSelection()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIONavigationRail.AddItem")
            InvalidateVisual()
            RaiseNavigationRailChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Resets every index field to its empty state and raises both events. Calling it on an
        ''' empty rail returns early and raises nothing.
        ''' </summary>
        Public Function ClearItems() As DRAVOLIONavigationRail
            If _items.Count = 0 Then Return Me
            _items.Clear()
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIONavigationRail.ClearItems")
            InvalidateVisual()
            RaiseNavigationRailChangedSafe()
            RaiseSelectedItemChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Compares itemKey with ordinal equality against the stored, already normalized keys;
        ''' itemKey itself is not normalized. Returns False when nothing matches.
        ''' SelectedItemChanged fires only when the index actually changes.
        ''' </summary>
        Public Function SelectItem(itemKey As String) As Boolean
            Dim index = FindItemIndex(itemKey)
            If index < 0 Then Return False
            SetSelectedIndex(index, True)
            Return True
        End Function

        ''' <summary>
        ''' Steps the selection by one through MoveBy. At either end the clamped target equals the
        ''' current index, so no event fires.
        ''' </summary>
        Public Function MovePrevious() As DRAVOLIONavigationRail
            MoveBy(-1)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIONavigationRail
            MoveBy(1)
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIONavigationRail
            Title = value
            Return Me
        End Function

        Public Function WithCompact(value As Boolean) As DRAVOLIONavigationRail
            IsCompact = value
            Return Me
        End Function

        ''' <summary>
        ''' Forwards the size intent to the base control. MeasureIntrinsicSize and the responsive
        ''' plan in Render read it back through MyBase.SizeIntent.
        ''' </summary>
        Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIONavigationRail
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout queries run the full intrinsic measurement and keep only the part they need.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), MyBase.SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), MyBase.SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' A null measure context falls back to EnsureContext(Nothing) instead of dereferencing it.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As Layout.DRAVOLIOSizeContext
            If context Is Nothing Then Return Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Measures from fixed tokens, not from the items or the title. Width depends on compact
        ''' mode, height uses the preferred token with a minimum-height token, and width is capped
        ''' by MaxWidthDip while height is unbounded. An equal PaddingDip inset is applied on all
        ''' four sides, and the result is resolved against the caller's size intent.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As Layout.DRAVOLIOSizeContext,
                                             intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim width As Single = If(_isCompact, NavigationRailTokens.CompactWidthDip, NavigationRailTokens.PreferredWidthDip)
            Dim minWidth As Single = If(_isCompact, NavigationRailTokens.ContractCompactMinWidthDip, NavigationRailTokens.ContractExpandedMinWidthDip)
            Return Layout.DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(width, NavigationRailTokens.PreferredHeightDip),
                New SKSize(minWidth, NavigationRailTokens.ContractMinHeightDip),
                New SKSize(NavigationRailTokens.MaxWidthDip, Single.PositiveInfinity),
                intent,
                resolvedContext,
                Not _isCompact,
                True,
                New Layout.DRAVOLIOLayoutInset(NavigationRailTokens.PaddingDip, NavigationRailTokens.PaddingDip, NavigationRailTokens.PaddingDip, NavigationRailTokens.PaddingDip),
                Layout.DRAVOLIOLayoutInset.Empty,
                Layout.DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Draws the surface, then the header, item and footer regions. Degenerate bounds (1 px or
        ''' less) are rejected both before and after snapping, because snapping to the device pixel
        ''' grid can shrink a rectangle.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The plan combines theme-driven responsive thresholds for these bounds with the
            ' compact flag. It supplies every pixel size, scale and visibility switch used by the
            ' Draw methods below.
            Dim plan = DRAVOLIONavigationRailLayoutPlan.Create(
                Layout.DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, MyBase.SizeIntent, DRAVOLIONavigationRailLayoutPlan.Thresholds),
                _isCompact)
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' The content area is the snapped bounds inset by the plan padding on every side. For
            ' example, 200×600 px with 16 px padding gives 168×568 px.
            _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Cleared before any item is drawn, so only items painted in this frame can be hit.
            _hits.Clear()
            Dim isRtl = DRAVOLIONavigationRailPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIONavigationRailPolicy.ResolveAccentColor(ctx)
            ' Header, items and footer are drawn in this order. DrawItems subtracts the header and
            ' footer heights from the plan, so the three regions stack without overlapping.
            DrawHeader(canvas, ctx, _contentRect, plan, isRtl)
            DrawItems(canvas, ctx, _contentRect, plan, accent, isRtl)
            DrawFooter(canvas, ctx, _contentRect, plan, isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIONavigationRailLayoutPlan,
                               isRtl As Boolean)
            ' Skipped when the plan hides the header or gives it no height. In that case DrawItems
            ' also drops the header gap.
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then Return

            Dim headerRect = PixelSnap.SnapRect(New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx), plan.Dpi)
            Dim accent = DRAVOLIONavigationRailPolicy.ResolveAccentColor(ctx)

            ' The chip is 74 DIP scaled by DPI and chrome scale, but never more than 34% of the
            ' header width. At DPI 1 and scale 1 with a 180 px header: min(74, 61.2) = 61.2 px.
            Dim badgeWidth = Math.Min(74.0F * plan.Dpi * plan.ResponsiveProfile.ChromeScale, headerRect.Width * 0.34F)
            Dim badgeHeight = 22.0F * plan.Dpi * plan.ResponsiveProfile.ChromeScale
            ' The chip sits at the trailing edge, right in left-to-right and left in
            ' right-to-left, 4 DIP below the header top.
            Dim badgeRect = If(isRtl,
                New SKRect(headerRect.Left, headerRect.Top + 4.0F * plan.Dpi, headerRect.Left + badgeWidth, headerRect.Top + 4.0F * plan.Dpi + badgeHeight),
                New SKRect(headerRect.Right - badgeWidth, headerRect.Top + 4.0F * plan.Dpi, headerRect.Right, headerRect.Top + 4.0F * plan.Dpi + badgeHeight))
            Using badgePaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(NavigationRailTokens.HeaderChipFillAlpha)}
                ' A radius of 999 exceeds any realistic half-height, so the chip ends are drawn as
                ' full semicircles.
                canvas.DrawRoundRect(badgeRect, 999.0F, 999.0F, badgePaint)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, badgeRect, plan.Dpi, DRAVOLIOTextStyle.Caption,
                 DRAVOLIONavigationRailPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)

            ' The title takes the width left beside the chip with a 10 DIP gap. Its height is 32
            ' DIP scaled by content scale, and its alignment follows reading direction.
            Dim titleRect = If(isRtl,
                New SKRect(badgeRect.Right + 10.0F * plan.Dpi, headerRect.Top, headerRect.Right, headerRect.Top + 32.0F * plan.Dpi * plan.ResponsiveProfile.ContentScale),
                New SKRect(headerRect.Left, headerRect.Top, badgeRect.Left - 10.0F * plan.Dpi, headerRect.Top + 32.0F * plan.Dpi * plan.ResponsiveProfile.ContentScale))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, plan.Dpi, DRAVOLIOTextStyle.Label,
                 DRAVOLIONavigationRailPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            ' The boundary note fills the header below the 32 DIP title band, down to the header
            ' bottom.
            If plan.ShowBoundaryText Then
                Dim noteRect = New SKRect(headerRect.Left, headerRect.Top + 32.0F * plan.Dpi, headerRect.Right, headerRect.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Visual navigation rail only • app owns routing and content", noteRect, plan.Dpi, DRAVOLIOTextStyle.Caption,
                    DRAVOLIONavigationRailPolicy.ResolveMutedTextColor(ctx).WithAlpha(NavigationRailTokens.MutedTextAlpha), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            End If
        End Sub

        Private Sub DrawItems(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              content As SKRect,
                              plan As DRAVOLIONavigationRailLayoutPlan,
                              accent As SKColor,
                              isRtl As Boolean)
            ' Each gap between regions is 10 DIP times GapScale, and it is added only when the
            ' neighbouring header or footer is shown.
            Dim top = content.Top + plan.HeaderHeightPx + If(plan.ShowHeader, 10.0F * plan.Dpi * plan.ResponsiveProfile.GapScale, 0.0F)
            Dim bottom = content.Bottom - plan.FooterHeightPx - If(plan.ShowFooter, 10.0F * plan.Dpi * plan.ResponsiveProfile.GapScale, 0.0F)
            _itemsRect = PixelSnap.SnapRect(New SKRect(content.Left, top, content.Right, bottom), plan.Dpi)
            If _itemsRect.Width <= 1.0F OrElse _itemsRect.Height <= 1.0F Then Return

            ' With no items, a centred placeholder is drawn and no hit rectangles are added, so
            ' pointer clicks select nothing.
            If _items.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No navigation items yet", _itemsRect, plan.Dpi, DRAVOLIOTextStyle.Body,
                    DRAVOLIONavigationRailPolicy.ResolveMutedTextColor(ctx).WithAlpha(NavigationRailTokens.EmptyTextAlpha), TypographyTextPrimitives.TextAlign.Center)
                Return
            End If

            ' Re-clamps selection and scroll position before drawing, in case the item list
            ' changed since the last paint.
            NormalizeSelection()
            Dim itemHeight = plan.ItemHeightPx
            Dim itemGap = plan.ItemGapPx
            ' Adding one gap to the height before dividing counts gaps only between items.
            ' Example: 300 px height, 40 px items, 4 px gaps gives floor(304 / 44) = 6. The result
            ' is at least 1 even when no full item fits.
            Dim fittingCount = Math.Max(1, CInt(Math.Floor((_itemsRect.Height + itemGap) / (itemHeight + itemGap))))
            Dim previousVisibleCount = _lastVisibleCount
            ' The visible count is the smallest of the plan maximum, the number that fits, and the
            ' item count.
            _lastVisibleCount = Math.Min(plan.MaxVisibleItems, Math.Min(fittingCount, _items.Count))
            ' Only a changed visible count brings the selection back into view, so a wheel scroll
            ' past the selection is kept.
            If _lastVisibleCount <> previousVisibleCount Then _topIndex = DRAVOLIONavigationRailPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)

            ' Draws consecutive items starting at _topIndex, stacked by item height plus gap.
            ' Indexes past the list end are skipped.
            For local = 0 To _lastVisibleCount - 1
                Dim itemIndex = _topIndex + local
                If itemIndex < 0 OrElse itemIndex >= _items.Count Then Continue For
                Dim y = _itemsRect.Top + local * (itemHeight + itemGap)
                Dim itemRect = PixelSnap.SnapRect(New SKRect(_itemsRect.Left, y, _itemsRect.Right, y + itemHeight), plan.Dpi)
                DrawItem(canvas, ctx, itemRect, itemIndex, plan, accent, isRtl)
            Next
        End Sub

        Private Sub DrawItem(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             rect As SKRect,
                             index As Integer,
                             plan As DRAVOLIONavigationRailLayoutPlan,
                             accent As SKColor,
                             isRtl As Boolean)
            ' Background states are applied in increasing precedence, so later assignments win:
            ' pressed over selected over hover over the default fill.
            Dim item = _items(index)
            Dim selected = index = _selectedIndex
            Dim hover = index = _hoverIndex
            Dim pressed = index = _pressedIndex

            Dim background = accent.WithAlpha(NavigationRailTokens.ItemFillAlpha)
            If hover Then background = accent.WithAlpha(NavigationRailTokens.ItemHoverAlpha)
            If selected Then background = accent.WithAlpha(NavigationRailTokens.ItemSelectedAlpha)
            If pressed Then background = accent.WithAlpha(NavigationRailTokens.ItemPressedAlpha)

            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = background}
                canvas.DrawRoundRect(rect, plan.ItemRadiusPx, plan.ItemRadiusPx, fill)
            End Using

            ' A selected item also gets an outline at least 1 px wide and the leading-edge
            ' indicator bar.
            If selected Then
                Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                        .Color = accent.WithAlpha(NavigationRailTokens.ItemStrokeAlpha)}
                    canvas.DrawRoundRect(rect, plan.ItemRadiusPx, plan.ItemRadiusPx, stroke)
                End Using
                DrawSelectedRail(canvas, rect, plan, accent, isRtl)
            End If

            Dim iconSize = plan.GlyphBoxSizePx
            ' The glyph box sits at the leading edge, mirrored for right-to-left, and is
            ' vertically centred in the item.
            Dim iconLeft = If(isRtl, rect.Right - plan.ItemPaddingPx - iconSize, rect.Left + plan.ItemPaddingPx)
            Dim iconRect As New SKRect(iconLeft, rect.MidY - iconSize / 2.0F, iconLeft + iconSize, rect.MidY + iconSize / 2.0F)
            DrawGlyph(canvas, ctx, iconRect, item.Glyph, plan, accent, selected)

            ' Labels appear only when the plan allows them. The label spans from 10 DIP past the
            ' glyph to the item padding on the far side.
            If plan.ShowLabels Then
                Dim textLeft = If(isRtl, rect.Left + plan.ItemPaddingPx, iconRect.Right + 10.0F * plan.Dpi)
                Dim textRight = If(isRtl, iconRect.Left - 10.0F * plan.Dpi, rect.Right - plan.ItemPaddingPx)
                Dim labelRect As New SKRect(textLeft, rect.Top, textRight, rect.Bottom)
                Dim labelAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
                ' When a badge is shown, the label is cut so that it ends 8 DIP before the badge.
                ' Math.Max and Math.Min only ever shrink the label, never widen it.
                If item.Badge.Length > 0 AndAlso plan.ShowBadges Then
                    Dim badgeRect = ResolveBadgeRect(rect, plan, isRtl)
                    DrawBadge(canvas, ctx, badgeRect, item.Badge, plan, accent)
                    If isRtl Then
                        labelRect = New SKRect(Math.Max(labelRect.Left, badgeRect.Right + 8.0F * plan.Dpi), labelRect.Top, labelRect.Right, labelRect.Bottom)
                    Else
                        labelRect = New SKRect(labelRect.Left, labelRect.Top, Math.Min(labelRect.Right, badgeRect.Left - 8.0F * plan.Dpi), labelRect.Bottom)
                    End If
                End If
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Label, labelRect, plan.Dpi, DRAVOLIOTextStyle.Body,
                    DRAVOLIONavigationRailPolicy.ResolvePrimaryTextColor(ctx), labelAlign)
            End If

            ' The hit rectangle is recorded after painting and covers the whole item, even in
            ' label-less layouts.
            _hits.Add(New NavigationRailHit(index, rect))
        End Sub

        Private Sub DrawSelectedRail(canvas As SKCanvas,
                                     rect As SKRect,
                                     plan As DRAVOLIONavigationRailLayoutPlan,
                                     accent As SKColor,
                                     isRtl As Boolean)
            ' The bar sits on the leading edge, inset 10 DIP top and bottom. Its corner radius is
            ' half its width, which gives rounded ends.
            Dim railWidth = plan.SelectedRailWidthPx
            Dim barRect = If(isRtl,
                New SKRect(rect.Right - railWidth, rect.Top + 10.0F * plan.Dpi, rect.Right, rect.Bottom - 10.0F * plan.Dpi),
                New SKRect(rect.Left, rect.Top + 10.0F * plan.Dpi, rect.Left + railWidth, rect.Bottom - 10.0F * plan.Dpi))
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(190)}
                canvas.DrawRoundRect(barRect, railWidth / 2.0F, railWidth / 2.0F, fill)
            End Using
        End Sub

        Private Sub DrawGlyph(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              rect As SKRect,
                              text As String,
                              plan As DRAVOLIONavigationRailLayoutPlan,
                              accent As SKColor,
                              selected As Boolean)
            Using boxPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                ' A selected glyph box uses a fixed alpha of 86 in place of the token alpha.
                boxPaint.Color = accent.WithAlpha(If(selected, CByte(86), NavigationRailTokens.GlyphFillAlpha))
                canvas.DrawRoundRect(rect, plan.GlyphRadiusPx, plan.GlyphRadiusPx, boxPaint)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, rect, plan.Dpi, DRAVOLIOTextStyle.Micro,
                DRAVOLIONavigationRailPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)
        End Sub

        ''' <summary>
        ''' The badge has a fixed width of BadgeMinWidthPx whatever its text. It is vertically
        ''' centred at the trailing edge inside the item padding.
        ''' </summary>
        Private Function ResolveBadgeRect(rect As SKRect, plan As DRAVOLIONavigationRailLayoutPlan, isRtl As Boolean) As SKRect
            Dim width = plan.BadgeMinWidthPx
            Dim height = plan.BadgeHeightPx
            If isRtl Then
                Return New SKRect(rect.Left + plan.ItemPaddingPx, rect.MidY - height / 2.0F, rect.Left + plan.ItemPaddingPx + width, rect.MidY + height / 2.0F)
            End If
            Return New SKRect(rect.Right - plan.ItemPaddingPx - width, rect.MidY - height / 2.0F, rect.Right - plan.ItemPaddingPx, rect.MidY + height / 2.0F)
        End Function

        Private Sub DrawBadge(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              rect As SKRect,
                              text As String,
                              plan As DRAVOLIONavigationRailLayoutPlan,
                              accent As SKColor)
            Using badgePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(NavigationRailTokens.BadgeFillAlpha)}
                canvas.DrawRoundRect(rect, plan.BadgeRadiusPx, plan.BadgeRadiusPx, badgePaint)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, rect, plan.Dpi, DRAVOLIOTextStyle.Micro,
                 DRAVOLIONavigationRailPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIONavigationRailLayoutPlan,
                               isRtl As Boolean)
            ' Skipped when the plan hides the footer or gives it no height.
            If Not plan.ShowFooter OrElse plan.FooterHeightPx <= 0.0F Then Return
            Dim footerRect = PixelSnap.SnapRect(New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom), plan.Dpi)
            Dim accent = DRAVOLIONavigationRailPolicy.ResolveAccentColor(ctx)
            Using footerPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(NavigationRailTokens.FooterFillAlpha)}
                canvas.DrawRoundRect(footerRect, 12.0F * plan.Dpi, 12.0F * plan.Dpi, footerPaint)
            End Using
            ' Shows the selected item's label when the selection is valid, and otherwise the same
            ' boundary note used in the header.
            Dim text = If(_selectedIndex >= 0 AndAlso _selectedIndex < _items.Count, "Selected • " & _items(_selectedIndex).Label, "Visual navigation rail only • app owns routing and content")
            Dim textRect As New SKRect(footerRect.Left + 10.0F * plan.Dpi, footerRect.Top, footerRect.Right - 10.0F * plan.Dpi, footerRect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, plan.Dpi, DRAVOLIOTextStyle.Micro,
                 DRAVOLIONavigationRailPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        ''' <summary>
        ''' Repaints only when the hovered index changes. A move that lands on no item sets the
        ''' hover to -1.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hit = HitTest(ptPx)
            Dim newIndex = If(hit Is Nothing, -1, hit.Index)
            If newIndex = _hoverIndex Then Exit Sub
            _hoverIndex = newIndex
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Only the button value &amp;H100000 is handled. A press that misses every item still
        ''' reports handled when it lands inside the content area, but it records no pressed item.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False
            Dim hit = HitTest(ptPx)
            If hit Is Nothing Then Return _contentRect.Contains(ptPx.X, ptPx.Y)
            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' The pressed index is cleared before testing, so every release ends the pressed look. A
        ''' click completes only when the release is over the same item that was pressed.
        ''' SetSelectedIndex repaints in that case, and otherwise this method invalidates itself.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False
            Dim previousPressedIndex = _pressedIndex
            _pressedIndex = -1
            Dim hit = HitTest(ptPx)
            If hit IsNot Nothing AndAlso hit.Index = previousPressedIndex Then
                SetSelectedIndex(hit.Index, True)
                Return True
            End If
            InvalidateVisual()
            Return False
        End Function

        ''' <summary>
        ''' Clearing the pressed index here means a button released after the pointer leaves the
        ''' rail cannot select anything.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            _hoverIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Wheel input is claimed only over the items region from the last paint, and only when
        ''' more items exist than were visible.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Return Visible AndAlso Enabled AndAlso _itemsRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableItemViewport()
        End Function

        ''' <summary>
        ''' Also returns False when the viewport is already at the end that the wheel would move
        ''' toward.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            Return CanScrollItemViewport(delta)
        End Function

        ''' <summary>
        ''' Moves exactly one item per call regardless of the delta's size. A negative delta scrolls
        ''' toward later items. The selection is not moved, and DrawItems leaves _topIndex alone
        ''' unless the visible count changes.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollItemViewport(delta) Then Exit Sub
            If delta < 0 Then
                _topIndex = Math.Min(ResolveItemViewportMaxTop(), _topIndex + 1)
            ElseIf delta > 0 Then
                _topIndex = Math.Max(0, _topIndex - 1)
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Up and Down move by one, Home and End jump to the ends, and PageUp and PageDown move by
        ''' the last visible count (at least 1). Returns False when disabled or empty so other
        ''' handlers can see the key.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse _items.Count = 0 Then Return False

            Select Case keyCode
                Case Keys.Up
                    MoveBy(-1)
                    Return True
                Case Keys.Down
                    MoveBy(1)
                    Return True
                Case Keys.Home
                    SetSelectedIndex(0, True)
                    Return True
                Case Keys.End
                    SetSelectedIndex(_items.Count - 1, True)
                    Return True
                Case Keys.PageUp
                    MoveBy(-Math.Max(1, _lastVisibleCount))
                    Return True
                Case Keys.PageDown
                    MoveBy(Math.Max(1, _lastVisibleCount))
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The target index is bounded against the item count by the policy's ClampIndex before it
        ''' is applied.
        ''' </summary>
        Private Sub MoveBy(delta As Integer)
            If _items.Count <= 0 Then Exit Sub
            SetSelectedIndex(DRAVOLIONavigationRailPolicy.ClampIndex(_selectedIndex + delta, _items.Count), True)
        End Sub

        ''' <summary>
        ''' True only when more items exist than the last paint could show.
        ''' </summary>
        Private Function HasScrollableItemViewport() As Boolean
            Return _items.Count > Math.Max(0, _lastVisibleCount)
        End Function

        ''' <summary>
        ''' Highest valid top index, the item count minus the visible count with the visible count
        ''' floored at 1. For example, 10 items with 6 visible gives 4.
        ''' </summary>
        Private Function ResolveItemViewportMaxTop() As Integer
            Return Math.Max(0, _items.Count - Math.Max(1, _lastVisibleCount))
        End Function

        ''' <summary>
        ''' A negative delta needs room toward the end, a positive delta needs room toward the
        ''' start, and a zero delta never scrolls.
        ''' </summary>
        Private Function CanScrollItemViewport(delta As Integer) As Boolean
            If Not HasScrollableItemViewport() Then Return False
            Dim maxTop = ResolveItemViewportMaxTop()
            If delta < 0 Then Return _topIndex < maxTop
            If delta > 0 Then Return _topIndex > 0
            Return False
        End Function

        ''' <summary>
        ''' Runs after the item list changes and before drawing. It keeps the selection within the
        ''' list and _topIndex within 0..max top.
        ''' </summary>
        Private Sub NormalizeSelection()
            _selectedIndex = DRAVOLIONavigationRailPolicy.ClampIndex(_selectedIndex, _items.Count)
            _topIndex = Math.Max(0, Math.Min(_topIndex, ResolveItemViewportMaxTop()))
        End Sub

        ''' <summary>
        ''' A negative clamped result happens when the list is empty. The selection is then cleared
        ''' with no repaint or event. Otherwise the viewport follows the new selection, a repaint
        ''' always happens, and the event fires only on an actual change when requested.
        ''' </summary>
        Private Sub SetSelectedIndex(index As Integer, shouldRaiseSelectionEvent As Boolean)
            Dim normalized = DRAVOLIONavigationRailPolicy.ClampIndex(index, _items.Count)
            If normalized < 0 Then
                _selectedIndex = -1
                Exit Sub
            End If

            Dim changed = normalized <> _selectedIndex
            _selectedIndex = normalized
            _topIndex = DRAVOLIONavigationRailPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)
            InvalidateVisual()
            If changed AndAlso shouldRaiseSelectionEvent Then RaiseSelectedItemChangedSafe()
        End Sub

        ''' <summary>
        ''' Linear ordinal search. It returns the first match or -1, and AddItem's duplicate check
        ''' makes the first match the only one.
        ''' </summary>
        Private Function FindItemIndex(itemKey As String) As Integer
            For index = 0 To _items.Count - 1
                If String.Equals(_items(index).Key, itemKey, StringComparison.Ordinal) Then Return index
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns the first rectangle containing the point, in draw order, or Nothing when the
        ''' point is between or outside the items.
        ''' </summary>
        Private Overloads Function HitTest(point As SKPoint) As NavigationRailHit
            For Each hit In _hits
                If hit.Rect.Contains(point.X, point.Y) Then Return hit
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Shrinks a rectangle by the same amount on all sides. Render checks the result for
        ''' degenerate size after snapping.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' Exceptions thrown by subscribers are passed to the silencer with an event label and do
        ''' not propagate to the method that changed the items.
        ''' </summary>
        Private Sub RaiseNavigationRailChangedSafe()
            Try
                RaiseEvent NavigationRailChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIONavigationRail.NavigationRailChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Same exception handling as the item list event, labelled for the selection event.
        ''' </summary>
        Private Sub RaiseSelectedItemChangedSafe()
            Try
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIONavigationRail.SelectedItemChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Returns the default manifest and does not depend on this instance's items or state.
        ''' </summary>
        Friend Function CreateNavigationRailReadinessManifest() As DRAVOLIONavigationRailReadinessManifest
            Return DRAVOLIONavigationRailReadinessManifest.CreateDefault()
        End Function
    End Class

End Namespace
