' Draws a master/detail split view with SkiaSharp and manages its selection and scroll state. The
' control holds an ordered list of keyed items, one selected index, hover and pressed indexes, and
' the index of the first visible row in the master list. Public fluent methods change the list or
' the selection, then request a relayout, repaint and raise the change events. Each Render
' rebuilds the pane rectangles and the row hit list, so pointer input is always tested against
' what the last paint drew. The row count that fit in the last paint is stored and reused by
' scrolling, paging and keep-selection-visible logic, and right-to-left mode mirrors pane sides,
' text alignment and the Left/Right keys.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography

Namespace ZenleNor.Components
    ''' <summary>
    ''' Visual master/detail surface for the DRAVOLIO component catalog.
    ''' The control provides the visual split-view surface and selection state only:
    ''' master navigation item layout, selected detail presentation, and preview actions.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOMasterDetailView
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type when the class is first initialized; Render passes it to the
        ''' card surface drawing.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOMasterDetailView))

        ''' <summary>
        ''' One painter per control, reused on every paint for the card background.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Insertion order is display order. The selected, hover, pressed and top indexes and every
        ''' hit entry are positions in this list.
        ''' </summary>
        Private ReadOnly _items As New List(Of MasterDetailItemState)()
        ''' <summary>
        ''' Holds only the rows drawn in the latest paint, each with its absolute item index, so
        ''' rows scrolled out of view cannot be clicked.
        ''' </summary>
        Private ReadOnly _hits As New List(Of MasterDetailItemHit)()

        Private _title As String = "Master detail"
        ''' <summary>
        ''' -1 means nothing is selected; AddItem sets this to 0 when the first item arrives.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' -1 when the pointer is not over a drawn row; changing it only triggers a repaint.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Set on a left press over a row and compared on release, so a click selects only when
        ''' press and release land on the same row.
        ''' </summary>
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' First item index drawn in the master list. The wheel and SetSelectedIndex move it, and
        ''' NormalizeViewState clamps it at paint time.
        ''' </summary>
        Private _topIndex As Integer
        ''' <summary>
        ''' Rows that fit in the master pane at the last paint, capped by the plan's
        ''' MaxVisibleItems. Starting at the token value lets paging and scrolling work before the
        ''' first paint.
        ''' </summary>
        Private _lastVisibleCount As Integer = MasterDetailViewTokens.MaxVisibleItems

        ''' <summary>
        ''' Pixel rectangles from the last paint. They start empty, so mouse-down and wheel checks
        ''' miss until something has been drawn.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        Private _masterRect As SKRect = SKRect.Empty
        Private _detailRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F

        Public Event MasterDetailChanged As EventHandler
        Public Event SelectedItemChanged As EventHandler

        ''' <summary>
        ''' Sets the field directly in the initializer, so unlike the Title setter no layout refresh
        ''' or repaint is requested while building.
        ''' </summary>
        Public Shared Function Create(Optional ByVal title As String = Nothing) As DRAVOLIOMasterDetailView
            Return New DRAVOLIOMasterDetailView() With {
                ._title = DRAVOLIOMasterDetailViewPolicy.NormalizeTitle(title)
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Comparing the normalized value ordinally makes repeated assignments of an
                ' equivalent title a no-op with no relayout.
                Dim normalized As String = DRAVOLIOMasterDetailViewPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' A title change is reported as size-affecting before the repaint is queued.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMasterDetailView.Title")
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

        Public ReadOnly Property SelectedItemKey As String
            Get
                ' Out-of-range or -1 selection yields an empty string, not Nothing.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return String.Empty
                Return _items(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIOMasterDetailViewPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Copies the keys into a new list before wrapping it, so later adds or clears do not
        ''' change a list a caller already holds.
        ''' </summary>
        Public Function GetItemKeys() As IReadOnlyList(Of String)
            Dim keys As New List(Of String)()
            For Each item As MasterDetailItemState In _items
                keys.Add(item.Key)
            Next
            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        Public Function AddItem(
            ByVal itemKey As String,
            ByVal title As String,
            Optional ByVal subtitle As String = Nothing,
            Optional ByVal detailTitle As String = Nothing,
            Optional ByVal detailText As String = Nothing,
            Optional ByVal badgeText As String = Nothing) As DRAVOLIOMasterDetailView

            ' Once the MaxItems token is reached, further adds are ignored without any event, and
            ' the method still returns Me for chaining.
            If _items.Count >= MasterDetailViewTokens.MaxItems Then
                Return Me
            End If

            ' Keys are normalized with the "item" prefix and the next 1-based position as extra
            ' arguments. An item whose normalized key already exists is silently skipped.
            Dim normalizedKey As String = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(itemKey, "item", _items.Count + 1)
            If FindItemIndex(normalizedKey) >= 0 Then
                Return Me
            End If

            ' The detail title normalizer also receives the raw title argument, not the normalized
            ' one.
            _items.Add(New MasterDetailItemState(
                normalizedKey,
                DRAVOLIOMasterDetailViewPolicy.NormalizeItemTitle(title),
                DRAVOLIOMasterDetailViewPolicy.NormalizeSubtitle(subtitle),
                DRAVOLIOMasterDetailViewPolicy.NormalizeDetailTitle(detailTitle, title),
                DRAVOLIOMasterDetailViewPolicy.NormalizeDetailText(detailText),
                DRAVOLIOMasterDetailViewPolicy.NormalizeBadgeText(badgeText)))

            ' The first item added becomes selected, but SelectedItemChanged is not raised for it;
            ' only MasterDetailChanged fires.
            If _selectedIndex < 0 Then _selectedIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMasterDetailView.AddItem")
            InvalidateVisual()
            RaiseMasterDetailChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Clears the hit list as well, so a click before the next paint cannot hit a row that no
        ''' longer exists. SelectedItemChanged is not raised here.
        ''' </summary>
        Public Function ClearItems() As DRAVOLIOMasterDetailView
            _items.Clear()
            _hits.Clear()
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOMasterDetailView.ClearItems")
            InvalidateVisual()
            RaiseMasterDetailChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Returns False only for an unknown key. Reselecting the current item returns True but
        ''' raises no event, because SetSelectedIndex sees no change.
        ''' </summary>
        Public Function SelectItem(ByVal itemKey As String) As Boolean
            Dim index As Integer = FindItemIndex(itemKey)
            If index < 0 Then Return False
            SetSelectedIndex(index, shouldRaiseSelectionEvent:=True)
            Return True
        End Function

        ''' <summary>
        ''' Steps one item back through MoveBy, which passes the target index through ClampIndex.
        ''' </summary>
        Public Function MovePrevious() As DRAVOLIOMasterDetailView
            MoveBy(-1)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIOMasterDetailView
            MoveBy(1)
            Return Me
        End Function

        Public Function WithTitle(ByVal value As String) As DRAVOLIOMasterDetailView
            Title = value
            Return Me
        End Function

        ''' <summary>
        ''' Forwards the intent to the base SetSize and returns Me for chaining.
        ''' </summary>
        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOMasterDetailView
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Preferred and minimum layout sizes both come from one intrinsic measurement using the
        ''' current SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' A Nothing context is replaced by the default that EnsureContext builds.
        ''' </summary>
        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' The measurement uses fixed token sizes only; item count and title length do not affect
        ''' it. Width is capped by a token and height is unbounded, with equal token padding on all
        ''' four sides.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(MasterDetailViewTokens.PreferredWidthDip, MasterDetailViewTokens.PreferredHeightDip),
                New SKSize(MasterDetailViewTokens.ContractMinWidthDip, MasterDetailViewTokens.ContractMinHeightDip),
                New SKSize(MasterDetailViewTokens.MaxWidthDip, Single.PositiveInfinity),
                intent,
                normalizedContext,
                True,
                True,
                New DRAVOLIOLayoutInset(MasterDetailViewTokens.PaddingDip, MasterDetailViewTokens.PaddingDip, MasterDetailViewTokens.PaddingDip, MasterDetailViewTokens.PaddingDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' The drawing order matters: ResolvePaneRects must run before the pane painters because
        ''' they read _masterRect and _detailRect, and the master pane must run before any hit test
        ''' because it refills _hits.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' The DPI is made safe before snapping; bounds that collapse to 1px or less after
            ' snapping stop the paint.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim safeBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If safeBounds.Width <= 1.0F OrElse safeBounds.Height <= 1.0F Then Return

            ' Built from the theme, snapped bounds and size intent. The plan decides stacked
            ' versus side-by-side layout and supplies every pixel metric used below.
            Dim plan As DRAVOLIOMasterDetailViewLayoutPlan = DRAVOLIOMasterDetailViewLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, safeBounds, SizeIntent, DRAVOLIOMasterDetailViewLayoutPlan.Thresholds))
            _primitives.DrawCardSurface(canvas, ctx, safeBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            _contentRect = PixelSnap.SnapRect(Inset(safeBounds, plan.ContentInsetPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Cleared here so that after this paint it holds only rows the master pane actually
            ' draws.
            _hits.Clear()
            ' Read again on every paint, so a change in direction takes effect on the next
            ' repaint.
            Dim isRtl As Boolean = DRAVOLIOMasterDetailViewPolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIOMasterDetailViewPolicy.ResolveAccentColor(ctx)

            DrawHeader(canvas, ctx, _contentRect, dpi, plan, isRtl)
            ResolvePaneRects(_contentRect, dpi, plan, isRtl)
            DrawMasterPane(canvas, ctx, _masterRect, dpi, plan, accent, isRtl)
            DrawDetailPane(canvas, ctx, _detailRect, dpi, plan, accent, isRtl)
            If Not plan.IsStacked Then DrawSelectionConnector(canvas, _masterRect, _detailRect, dpi, plan, accent, isRtl)
            DrawFooter(canvas, ctx, _contentRect, dpi, plan, isRtl)
        End Sub

        Private Sub DrawHeader(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal content As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal isRtl As Boolean)
            ' The header is skipped when the plan hides it or gives it 1px or less of height.
            If plan Is Nothing OrElse Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 1.0F Then Return

            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _title,
                headerRect,
                dpi,
                DRAVOLIOTextStyle.Title,
                DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            If plan.ShowHeaderSummary Then
                ' The summary gets at most 45% of the header width. For example, a 400px header
                ' with a 240px SummaryWidthPx gives min(240, 180) = 180px.
                Dim summaryWidth As Single = Math.Min(plan.SummaryWidthPx, headerRect.Width * 0.45F)
                If summaryWidth <= 1.0F Then Return
                ' The summary sits at the edge opposite the title. The title rect spans the whole
                ' header, so the summary is drawn over the title's far end.
                Dim summaryRect As SKRect = If(isRtl,
                    New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom),
                    New SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    SummaryText,
                    summaryRect,
                    dpi,
                    DRAVOLIOTextStyle.Micro,
                    DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx),
                    If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
            End If
        End Sub

        Private Sub DrawMasterPane(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal accent As SKColor, ByVal isRtl As Boolean)
            If plan Is Nothing Then Return
            ' The pane background is drawn even when the list is empty, before the placeholder
            ' text.
            DrawPaneBackground(canvas, rect, dpi, plan, accent, MasterDetailViewTokens.MasterPaneFillAlpha)
            If _items.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No master items yet", Inset(rect, plan.ItemPaddingPx), dpi, DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(MasterDetailViewTokens.EmptyTextAlpha), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
                Return
            End If

            ' Clamps the selection and top index before rows are drawn, which absorbs wheel moves
            ' and item removals since the last paint.
            NormalizeViewState()
            Dim itemHeight As Single = plan.ItemHeightPx
            Dim itemGap As Single = plan.ItemGapPx
            Dim bodyRect As SKRect = Inset(rect, plan.PanePaddingPx)
            ' Adding one gap to the height accounts for the missing gap after the last row. For
            ' example, with a 300px body, 48px rows and 6px gaps: floor(306 / 54) = 5. The divisor
            ' is kept at 1 or more and the result at 1 or more.
            Dim possibleVisibleCount As Integer = Math.Max(1, CInt(Math.Floor((bodyRect.Height + itemGap) / Math.Max(1.0F, itemHeight + itemGap))))
            Dim previousVisibleCount As Integer = _lastVisibleCount
            _lastVisibleCount = Math.Min(plan.MaxVisibleItems, possibleVisibleCount)
            ' A changed visible count (a resize) brings the selection back into view; otherwise
            ' the wheel position is kept.
            If _lastVisibleCount <> previousVisibleCount Then _topIndex = DRAVOLIOMasterDetailViewPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)

            ' Counts the rows left from the top index. For example, 12 items, top 9 and 5 visible
            ' rows give 3 rows.
            Dim visibleLimit As Integer = Math.Min(_lastVisibleCount, _items.Count - _topIndex)
            If visibleLimit <= 0 Then Return

            For visibleOffset As Integer = 0 To visibleLimit - 1
                Dim index As Integer = _topIndex + visibleOffset
                Dim y As Single = bodyRect.Top + visibleOffset * (itemHeight + itemGap)
                ' A row may overrun the body by up to half a DIP, to absorb snapping rounding;
                ' anything further stops the loop.
                If y + itemHeight > bodyRect.Bottom + 0.5F * dpi Then Exit For
                Dim itemRect As SKRect = PixelSnap.SnapRect(New SKRect(bodyRect.Left, y, bodyRect.Right, y + itemHeight), dpi)
                DrawMasterItem(canvas, ctx, itemRect, index, dpi, plan, accent, isRtl)
            Next
        End Sub

        Private Sub DrawMasterItem(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal index As Integer, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal accent As SKColor, ByVal isRtl As Boolean)
            Dim item As MasterDetailItemState = _items(index)
            ' The checks below assign in order, so pressed overrides hover, hover overrides
            ' selected, and selected overrides the default fill.
            Dim isSelected As Boolean = index = _selectedIndex
            Dim isHover As Boolean = index = _hoverIndex
            Dim isPressed As Boolean = index = _pressedIndex

            Dim fillColor As SKColor = accent.WithAlpha(MasterDetailViewTokens.ItemFillAlpha)
            If isSelected Then fillColor = accent.WithAlpha(MasterDetailViewTokens.ItemSelectedAlpha)
            If isHover Then fillColor = accent.WithAlpha(MasterDetailViewTokens.ItemHoverAlpha)
            If isPressed Then fillColor = accent.WithAlpha(MasterDetailViewTokens.ItemPressedAlpha)

            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = fillColor
                }
                canvas.DrawRoundRect(rect, plan.ItemRadiusPx, plan.ItemRadiusPx, fill)
            End Using

            ' A selected row also gets an outline and a 2-DIP accent rail on its leading edge
            ' (right in RTL), inset 10 DIP from its top and bottom.
            If isSelected Then
                Using stroke As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, dpi),
                        .Color = accent.WithAlpha(MasterDetailViewTokens.ItemSelectedStrokeAlpha)
                    }
                    canvas.DrawRoundRect(rect, plan.ItemRadiusPx, plan.ItemRadiusPx, stroke)
                End Using

                Dim railRect As SKRect = If(isRtl,
                    New SKRect(rect.Right - 4.0F * dpi, rect.Top + 10.0F * dpi, rect.Right - 2.0F * dpi, rect.Bottom - 10.0F * dpi),
                    New SKRect(rect.Left + 2.0F * dpi, rect.Top + 10.0F * dpi, rect.Left + 4.0F * dpi, rect.Bottom - 10.0F * dpi))
                Using railFill As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Color = accent.WithAlpha(230)
                    }
                    canvas.DrawRoundRect(railRect, 2.0F * dpi, 2.0F * dpi, railFill)
                End Using
            End If

            Dim padding As Single = plan.ItemPaddingPx
            ' The title band starts at least 3 DIP down (7 DIP times ChromeScale) and ends at 30
            ' scaled DIP or the row height, whichever is smaller. The subtitle band fills the
            ' space from below it to a small bottom margin.
            Dim titleRect As New SKRect(rect.Left + padding, rect.Top + Math.Max(3.0F * dpi, 7.0F * plan.ResponsiveProfile.ChromeScale * dpi), rect.Right - padding, rect.Top + Math.Min(rect.Height, 30.0F * plan.ResponsiveProfile.ChromeScale * dpi))
            Dim subtitleRect As New SKRect(rect.Left + padding, titleRect.Bottom + 2.0F * plan.ResponsiveProfile.GapScale * dpi, rect.Right - padding, rect.Bottom - Math.Max(2.0F * dpi, 5.0F * plan.ResponsiveProfile.GapScale * dpi))
            Dim textAlign As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, dpi, DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), textAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            ' The subtitle is dropped when its band is 6 DIP tall or less.
            If plan.ShowItemSubtitle AndAlso subtitleRect.Height > 6.0F * dpi Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Subtitle, subtitleRect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), textAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If

            If plan.ShowBadges Then
                DrawBadge(canvas, ctx, rect, item.BadgeText, dpi, plan, accent, isRtl)
            End If

            ' The hit uses the snapped row rect and the absolute item index, so HitTest maps
            ' straight back into _items.
            _hits.Add(New MasterDetailItemHit(index, rect))
        End Sub

        Private Sub DrawBadge(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal itemRect As SKRect, ByVal text As String, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal accent As SKColor, ByVal isRtl As Boolean)
            ' Nothing is drawn for blank badge text.
            If String.IsNullOrWhiteSpace(text) Then Return

            ' Width is estimated from character count. For example, 4 characters at DPI 1 with
            ' both scales 1 give 4*7 + 18 = 46px, then clamped between the plan's badge minimum
            ' and maximum.
            Dim textWidth As Single = Math.Min(plan.BadgeMaxWidthPx, Math.Max(plan.BadgeMinWidthPx, text.Length * 7.0F * dpi * plan.ResponsiveProfile.ContentScale + 18.0F * dpi * plan.ResponsiveProfile.ChromeScale))
            ' The badge is 22 DIP tall (9 to 31 DIP from the row top) and 10 DIP from the trailing
            ' edge (left edge in RTL), and its 11 DIP radius makes it a pill.
            Dim badgeRect As SKRect = If(isRtl,
                New SKRect(itemRect.Left + 10.0F * dpi, itemRect.Top + 9.0F * dpi, itemRect.Left + 10.0F * dpi + textWidth, itemRect.Top + 31.0F * dpi),
                New SKRect(itemRect.Right - 10.0F * dpi - textWidth, itemRect.Top + 9.0F * dpi, itemRect.Right - 10.0F * dpi, itemRect.Top + 31.0F * dpi))
            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(MasterDetailViewTokens.BadgeFillAlpha)
                }
                canvas.DrawRoundRect(badgeRect, 11.0F * dpi, 11.0F * dpi, fill)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, badgeRect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawDetailPane(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal accent As SKColor, ByVal isRtl As Boolean)
            If plan Is Nothing Then Return
            DrawPaneBackground(canvas, rect, dpi, plan, accent, MasterDetailViewTokens.DetailPaneFillAlpha)
            Dim bodyRect As SKRect = Inset(rect, plan.DetailPaddingPx)

            ' When there is no valid selection, only the background and a centered placeholder are
            ' drawn.
            If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Select an item to see details", bodyRect, dpi, DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(MasterDetailViewTokens.EmptyTextAlpha), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
                Return
            End If

            Dim item As MasterDetailItemState = _items(_selectedIndex)
            Dim textAlign As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            ' A running cursor stacks the optional eyebrow, the title and the optional subtitle
            ' downward; each block advances it by its height plus a scaled gap.
            Dim currentY As Single = bodyRect.Top

            If plan.ShowDetailEyebrow Then
                Dim eyebrowRect As New SKRect(bodyRect.Left, currentY, bodyRect.Right, currentY + 22.0F * dpi * plan.ResponsiveProfile.ChromeScale)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Detail preview", eyebrowRect, dpi, DRAVOLIOTextStyle.Label, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), textAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
                currentY = eyebrowRect.Bottom + 3.0F * dpi * plan.ResponsiveProfile.GapScale
            End If

            Dim titleRect As New SKRect(bodyRect.Left, currentY, bodyRect.Right, currentY + 36.0F * dpi * plan.ResponsiveProfile.ChromeScale)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.DetailTitle, titleRect, dpi, DRAVOLIOTextStyle.SectionTitle, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), textAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            currentY = titleRect.Bottom + 3.0F * dpi * plan.ResponsiveProfile.GapScale

            If plan.ShowDetailSubtitle Then
                Dim subtitleRect As New SKRect(bodyRect.Left, currentY, bodyRect.Right, currentY + 24.0F * dpi * plan.ResponsiveProfile.ChromeScale)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Subtitle, subtitleRect, dpi, DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), textAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
                currentY = subtitleRect.Bottom + plan.DetailGapPx
            End If

            ' When actions are shown, their strip height is reserved at the bottom so body text
            ' stops above it.
            Dim textBottom As Single = If(plan.ShowDetailActions, bodyRect.Bottom - plan.DetailActionHeightPx, bodyRect.Bottom)
            DrawDetailTextLines(canvas, ctx, item.DetailText, New SKRect(bodyRect.Left, currentY, bodyRect.Right, textBottom), dpi, plan, textAlign)

            If plan.ShowDetailActions Then
                Dim actionTop As Single = bodyRect.Bottom - plan.DetailActionHeightPx
                Dim actionRect As New SKRect(bodyRect.Left, actionTop, bodyRect.Right, bodyRect.Bottom)
                DrawDetailActionStrip(canvas, ctx, actionRect, dpi, plan, accent, item, isRtl)
            End If
        End Sub

        Private Sub DrawSelectionConnector(ByVal canvas As SKCanvas, ByVal master As SKRect, ByVal detail As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal accent As SKColor, ByVal isRtl As Boolean)
            If _selectedIndex < 0 OrElse master.IsEmpty OrElse detail.IsEmpty Then Return
            ' The line sits at half the master height or 0.7 of a row, whichever is smaller, so it
            ' stays near the top whatever row is selected. For example, with a 400px master and
            ' 48px rows, y = top + min(200, 33.6).
            Dim y As Single = master.Top + Math.Min(master.Height * 0.5F, plan.ItemHeightPx * 0.7F)
            ' It runs across the gap from the master's inner edge to the detail's inner edge;
            ' those edges swap in RTL.
            Dim startX As Single = If(isRtl, master.Left, master.Right)
            Dim endX As Single = If(isRtl, detail.Right, detail.Left)
            Using stroke As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = accent.WithAlpha(44)
                }
                canvas.DrawLine(startX, y, endX, y, stroke)
            End Using
        End Sub

        Private Sub DrawDetailActionStrip(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal accent As SKColor, ByVal item As MasterDetailItemState, ByVal isRtl As Boolean)
            Dim textAlign As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            ' The key label gets at most 55% of the strip or 250 scaled DIP, on the leading side.
            Dim keyWidth As Single = Math.Min(rect.Width * 0.55F, 250.0F * dpi * plan.ResponsiveProfile.ContentScale)
            Dim keyRect As SKRect = If(isRtl,
                New SKRect(rect.Right - keyWidth, rect.Top, rect.Right, rect.Bottom),
                New SKRect(rect.Left, rect.Top, rect.Left + keyWidth, rect.Bottom))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Key: " & item.Key, keyRect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), textAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

            ' Two equal chips sit at the trailing end with an 8 DIP gap: Open on the outer edge
            ' and the badge chip inside it, mirrored in RTL.
            Dim chipWidth As Single = 62.0F * dpi * plan.ResponsiveProfile.ChromeScale
            Dim chipHeight As Single = Math.Min(rect.Height, 24.0F * dpi * plan.ResponsiveProfile.ChromeScale)
            Dim openRect As SKRect
            Dim badgeRect As SKRect
            If isRtl Then
                openRect = New SKRect(rect.Left, rect.MidY - chipHeight * 0.5F, rect.Left + chipWidth, rect.MidY + chipHeight * 0.5F)
                badgeRect = New SKRect(openRect.Right + 8.0F * dpi, openRect.Top, openRect.Right + 8.0F * dpi + chipWidth, openRect.Bottom)
            Else
                openRect = New SKRect(rect.Right - chipWidth, rect.MidY - chipHeight * 0.5F, rect.Right, rect.MidY + chipHeight * 0.5F)
                badgeRect = New SKRect(openRect.Left - 8.0F * dpi - chipWidth, openRect.Top, openRect.Left - 8.0F * dpi, openRect.Bottom)
            End If

            DrawDetailChip(canvas, ctx, openRect, dpi, accent, "Open")
            ' An empty badge text shows "Ready" on the chip instead.
            DrawDetailChip(canvas, ctx, badgeRect, dpi, accent, If(item.BadgeText.Length = 0, "Ready", item.BadgeText))
        End Sub

        Private Sub DrawDetailChip(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal rect As SKRect, ByVal dpi As Single, ByVal accent As SKColor, ByVal text As String)
            ' Degenerate chips are skipped; a radius of half the height makes the chip a pill.
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(34)
                }
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, fill)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, rect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawDetailTextLines(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal text As String, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal align As TypographyTextPrimitives.TextAlign)
            If rect.Height <= 1.0F Then Return
            ' The text is normalized again, then DetailLineMaxChars and the plan's MaxDetailLines
            ' are passed to SplitDetailLines.
            Dim lines As List(Of String) = DRAVOLIOMasterDetailViewPolicy.SplitDetailLines(DRAVOLIOMasterDetailViewPolicy.NormalizeDetailText(text), MasterDetailViewTokens.DetailLineMaxChars, plan.MaxDetailLines)
            For index As Integer = 0 To lines.Count - 1
                Dim lineRect As New SKRect(rect.Left, rect.Top + index * plan.DetailLineHeightPx, rect.Right, rect.Top + (index + 1) * plan.DetailLineHeightPx)
                ' Lines stop once one would start at or below the area bottom; a line that starts
                ' inside but ends past it is still drawn.
                If lineRect.Top >= rect.Bottom Then Exit For
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, lines(index), lineRect, dpi, DRAVOLIOTextStyle.Body, DRAVOLIOMasterDetailViewPolicy.ResolvePrimaryTextColor(ctx).WithAlpha(MasterDetailViewTokens.DetailTextAlpha), align, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            Next
        End Sub

        Private Sub DrawFooter(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal content As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal isRtl As Boolean)
            If plan Is Nothing OrElse Not plan.ShowFooter OrElse plan.FooterHeightPx <= 1.0F Then Return
            ' The footer is anchored to the content bottom, matching the space ResolvePaneRects
            ' leaves above it.
            Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Visual master/detail surface only • application owns data, routing, and actions", footerRect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOMasterDetailViewPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawPaneBackground(ByVal canvas As SKCanvas, ByVal rect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal accent As SKColor, ByVal alpha As Byte)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            ' Without a plan, the token radius is scaled by DPI instead.
            Dim radius As Single = If(plan Is Nothing, MasterDetailViewTokens.PaneRadiusDip * dpi, plan.PaneRadiusPx)
            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(alpha)
                }
                canvas.DrawRoundRect(rect, radius, radius, fill)
            End Using
            Using stroke As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = accent.WithAlpha(MasterDetailViewTokens.PaneStrokeAlpha)
                }
                canvas.DrawRoundRect(rect, radius, radius, stroke)
            End Using
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint)
            ' Hover is tested against the rows from the last paint, and the control repaints only
            ' when the hovered row changes.
            Dim hit As MasterDetailItemHit = HitTest(ptPx)
            Dim nextHover As Integer = If(hit Is Nothing, -1, hit.Index)
            If nextHover <> _hoverIndex Then
                _hoverIndex = nextHover
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            ' Only the left button is handled. A press inside the content but off any row returns
            ' True without changing state; outside the content it returns False.
            If button <> CInt(MouseButtons.Left) Then Return False
            Dim hit As MasterDetailItemHit = HitTest(ptPx)
            If hit Is Nothing Then Return _contentRect.Contains(ptPx.X, ptPx.Y)
            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' The pressed index is cleared before the release is tested, so it never survives a
            ' mouse-up whatever the outcome.
            Dim wasPressed As Integer = _pressedIndex
            _pressedIndex = -1
            Dim hit As MasterDetailItemHit = HitTest(ptPx)
            ' Selection happens only when press and release hit the same row; dragging off the row
            ' cancels it and just repaints.
            If hit IsNot Nothing AndAlso hit.Index = wasPressed Then
                SetSelectedIndex(hit.Index, shouldRaiseSelectionEvent:=True)
                Return True
            End If
            InvalidateVisual()
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ByVal ctx As JalriRexContext)
            ' Leaving the control clears both hover and pressed state.
            _hoverIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRexContext)
            ' A cancelled gesture clears only the pressed state; hover is left as it was.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ByVal ctx As JalriRexContext)
            ' Losing host focus mid-press clears the pressed state so no row stays drawn pressed.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint) As Boolean
            ' The wheel is wanted only over the master pane, and only when there are more items
            ' than fit in it.
            Return Visible AndAlso Enabled AndAlso _masterRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableMasterViewport()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ByVal ctx As JalriRexContext, ByVal delta As Integer, ByVal ptPx As SKPoint) As Boolean
            ' Also returns False when the list is already at its end in the wheel's direction, so
            ' the control does not claim a wheel it cannot use.
            If delta = 0 Then Return False
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            Return CanScrollMasterViewport(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ByVal ctx As JalriRexContext, ByVal delta As Integer, ByVal ptPx As SKPoint)
            If Not CanScrollMasterViewport(delta) Then Return
            ' Each event moves one row whatever the delta size: negative scrolls toward later
            ' items, positive toward earlier ones.
            If delta < 0 Then
                _topIndex = Math.Min(ResolveMasterViewportMaxTop(), _topIndex + 1)
            ElseIf delta > 0 Then
                _topIndex = Math.Max(0, _topIndex - 1)
            End If
            ' The next paint clamps _topIndex into the range allowed by the visible row count.
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ByVal ctx As JalriRexContext, ByVal keyCode As Keys) As Boolean
            ' Disabled or empty views leave all keys unhandled.
            If Not Enabled OrElse _items.Count = 0 Then Return False

            Select Case keyCode
                ' Up and Left step back and Down and Right step forward. In RTL only Left and
                ' Right swap, so Left moves forward.
                Case Keys.Left, Keys.Up
                    MoveBy(If(DRAVOLIOMasterDetailViewPolicy.ResolveRightToLeft() AndAlso keyCode = Keys.Left, 1, -1))
                    Return True
                Case Keys.Right, Keys.Down
                    MoveBy(If(DRAVOLIOMasterDetailViewPolicy.ResolveRightToLeft() AndAlso keyCode = Keys.Right, -1, 1))
                    Return True
                Case Keys.Home
                    SetSelectedIndex(0, shouldRaiseSelectionEvent:=True)
                    Return True
                Case Keys.End
                    SetSelectedIndex(_items.Count - 1, shouldRaiseSelectionEvent:=True)
                    Return True
                ' Page keys move by the row count from the last paint, at least 1.
                Case Keys.PageUp
                    MoveBy(-Math.Max(1, _lastVisibleCount))
                    Return True
                Case Keys.PageDown
                    MoveBy(Math.Max(1, _lastVisibleCount))
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        ''' <summary>
        ''' Pointer presses do not take focus; focus is wanted only for keyboard use while visible
        ''' and enabled.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Private Sub MoveBy(ByVal delta As Integer)
            ' With no items nothing changes. Otherwise, for example, selection 2 with PageDown
            ' over 5 rows passes 7 to ClampIndex along with the count.
            If _items.Count <= 0 Then Return
            SetSelectedIndex(DRAVOLIOMasterDetailViewPolicy.ClampIndex(_selectedIndex + delta, _items.Count), shouldRaiseSelectionEvent:=True)
        End Sub

        Private Function HasScrollableMasterViewport() As Boolean
            ' Scrollable means there are more items than rows that fit in the last paint.
            Return _items.Count > Math.Max(0, _lastVisibleCount)
        End Function

        Private Function ResolveMasterViewportMaxTop() As Integer
            ' The largest top index that still fills the pane, e.g. 12 items and 5 visible rows
            ' give 7; never below 0.
            Return Math.Max(0, _items.Count - Math.Max(1, _lastVisibleCount))
        End Function

        ''' <summary>
        ''' A negative delta is allowed only while the top is below its maximum, a positive delta
        ''' only while the top is above 0, and zero never.
        ''' </summary>
        Private Function CanScrollMasterViewport(ByVal delta As Integer) As Boolean
            If Not HasScrollableMasterViewport() Then Return False
            Dim maxTop As Integer = ResolveMasterViewportMaxTop()
            If delta < 0 Then
                Return _topIndex < maxTop
            ElseIf delta > 0 Then
                Return _topIndex > 0
            End If
            Return False
        End Function

        Private Sub SetSelectedIndex(ByVal index As Integer, ByVal shouldRaiseSelectionEvent As Boolean)
            ' A negative result from ClampIndex clears the selection and returns without raising
            ' an event or requesting a repaint.
            Dim normalized As Integer = DRAVOLIOMasterDetailViewPolicy.ClampIndex(index, _items.Count)
            If normalized < 0 Then
                _selectedIndex = -1
                Return
            End If

            ' The change is detected before assigning, so reselecting the same index still
            ' repaints but raises no event.
            Dim changed As Boolean = normalized <> _selectedIndex
            _selectedIndex = normalized
            ' Scrolls the master list so the new selection falls within the last known visible row
            ' count.
            _topIndex = DRAVOLIOMasterDetailViewPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)
            InvalidateVisual()
            If changed AndAlso shouldRaiseSelectionEvent Then RaiseSelectedItemChangedSafe()
        End Sub

        Private Sub NormalizeViewState()
            ' An empty list forces no selection and scrolling back to the top.
            If _items.Count = 0 Then
                _selectedIndex = -1
                _topIndex = 0
                Return
            End If
            _selectedIndex = DRAVOLIOMasterDetailViewPolicy.ClampIndex(_selectedIndex, _items.Count)
            ' Keeps the top index between 0 and the maximum top for the last visible count.
            _topIndex = Math.Max(0, Math.Min(_topIndex, ResolveMasterViewportMaxTop()))
        End Sub

        ''' <summary>
        ''' Lookups normalize the key with position 1 and compare ordinally, so matching is
        ''' case-sensitive. Returns -1 when no key matches.
        ''' </summary>
        Private Function FindItemIndex(ByVal itemKey As String) As Integer
            Dim normalizedKey As String = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(itemKey, "item", 1)
            For index As Integer = 0 To _items.Count - 1
                If String.Equals(_items(index).Key, normalizedKey, StringComparison.Ordinal) Then
                    Return index
                End If
            Next
            Return -1
        End Function

        Private Sub ResolvePaneRects(ByVal content As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOMasterDetailViewLayoutPlan, ByVal isRtl As Boolean)
            ' When no plan is given, a fallback plan is built from an empty context and size so
            ' that the metrics below are always available.
            Dim responsivePlan As DRAVOLIOMasterDetailViewLayoutPlan = If(plan, DRAVOLIOMasterDetailViewLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, SizeIntent, DRAVOLIOMasterDetailViewLayoutPlan.Thresholds)))
            ' A header or footer gap is reserved only when that band has height. The body bottom
            ' is kept at or below the header bottom so its height cannot go negative.
            Dim headerBottom As Single = content.Top + responsivePlan.HeaderHeightPx + If(responsivePlan.HeaderHeightPx > 0.0F, responsivePlan.HeaderGapPx, 0.0F)
            Dim footerTop As Single = content.Bottom - responsivePlan.FooterHeightPx - If(responsivePlan.FooterHeightPx > 0.0F, responsivePlan.FooterGapPx, 0.0F)
            Dim bodyRect As New SKRect(content.Left, headerBottom, content.Right, Math.Max(headerBottom, footerTop))
            Dim gap As Single = responsivePlan.PaneGapPx

            ' A body of 1px or less clears both pane rects, so the pane painters and the wheel
            ' check see empty rectangles.
            If bodyRect.Width <= 1.0F OrElse bodyRect.Height <= 1.0F Then
                _masterRect = SKRect.Empty
                _detailRect = SKRect.Empty
                Return
            End If

            If responsivePlan.IsStacked Then
                ' The stacked master's desired height fits MaxVisibleItems rows. For example, 8px
                ' padding, 5 rows of 48px and 6px gaps give 16 + 240 + 24 = 280.
                Dim desiredMasterHeight As Single = responsivePlan.PanePaddingPx * 2.0F + responsivePlan.MaxVisibleItems * responsivePlan.ItemHeightPx + Math.Max(0, responsivePlan.MaxVisibleItems - 1) * responsivePlan.ItemGapPx
                ' Clamps the height between 36% and 50% of the body, capped by the larger of one
                ' padded row and 42%. For a 500px body, the 280 desired becomes max(180, 250) =
                ' 250, capped by max(64, 210) = 210.
                Dim masterHeight As Single = Math.Min(Math.Max(bodyRect.Height * 0.36F, Math.Min(bodyRect.Height * 0.5F, desiredMasterHeight)), Math.Max(responsivePlan.ItemHeightPx + responsivePlan.PanePaddingPx * 2.0F, bodyRect.Height * 0.42F))
                ' When the detail would get less than 48 DIP or two detail lines, the master
                ' instead takes half the body, but never less than one padded row.
                If bodyRect.Height - masterHeight - gap < Math.Max(48.0F * dpi, responsivePlan.DetailLineHeightPx * 2.0F) Then
                    masterHeight = Math.Max(responsivePlan.ItemHeightPx + responsivePlan.PanePaddingPx * 2.0F, bodyRect.Height * 0.5F)
                End If
                ' This final cap wins over the previous steps and leaves at least the gap plus 48
                ' DIP for the detail pane.
                masterHeight = Math.Min(masterHeight, Math.Max(0.0F, bodyRect.Height - gap - 48.0F * dpi))
                _masterRect = PixelSnap.SnapRect(New SKRect(bodyRect.Left, bodyRect.Top, bodyRect.Right, bodyRect.Top + masterHeight), dpi)
                _detailRect = PixelSnap.SnapRect(New SKRect(bodyRect.Left, _masterRect.Bottom + gap, bodyRect.Right, bodyRect.Bottom), dpi)
                Return
            End If

            ' The width is at least MasterMinWidthPx, then capped by MasterMaxRatio, which wins.
            ' For an 800px body with ratio 0.35, minimum 260px and maximum ratio 0.45: max(260,
            ' 280) = 280, then min(280, 360) = 280.
            Dim masterWidth As Single = Math.Max(responsivePlan.MasterMinWidthPx, bodyRect.Width * responsivePlan.MasterWidthRatio)
            masterWidth = Math.Min(masterWidth, bodyRect.Width * responsivePlan.MasterMaxRatio)

            ' RTL puts the master on the right; the detail pane takes the rest beyond the gap on
            ' the other side.
            If isRtl Then
                _masterRect = PixelSnap.SnapRect(New SKRect(bodyRect.Right - masterWidth, bodyRect.Top, bodyRect.Right, bodyRect.Bottom), dpi)
                _detailRect = PixelSnap.SnapRect(New SKRect(bodyRect.Left, bodyRect.Top, _masterRect.Left - gap, bodyRect.Bottom), dpi)
            Else
                _masterRect = PixelSnap.SnapRect(New SKRect(bodyRect.Left, bodyRect.Top, bodyRect.Left + masterWidth, bodyRect.Bottom), dpi)
                _detailRect = PixelSnap.SnapRect(New SKRect(_masterRect.Right + gap, bodyRect.Top, bodyRect.Right, bodyRect.Bottom), dpi)
            End If
        End Sub

        Private Overloads Function HitTest(ByVal point As SKPoint) As MasterDetailItemHit
            ' A linear scan that returns the first matching row; rows do not overlap, so order
            ' does not matter in practice.
            For Each hit As MasterDetailItemHit In _hits
                If hit.Rect.Contains(point.X, point.Y) Then Return hit
            Next
            Return Nothing
        End Function

        Private Shared Function Inset(ByVal rect As SKRect, ByVal amount As Single) As SKRect
            ' No clamping is done: a large amount produces an inverted rect, which callers reject
            ' by checking for a width or height of 1px or less.
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        Private Sub RaiseMasterDetailChangedSafe()
            ' Handler exceptions are caught and routed to DRAVOLIOExceptionSilencer, so a failing
            ' subscriber does not escape AddItem, ClearItems or the input handlers.
            Try
                RaiseEvent MasterDetailChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMasterDetailView.MasterDetailChanged", "RaiseMasterDetailChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\MasterDetailView\DRAVOLIOMasterDetailView.Events.vb", 29)
            End Try
        End Sub

        Private Sub RaiseSelectedItemChangedSafe()
            ' Same catch-and-route pattern as the change event, used for every selection change
            ' raised by SetSelectedIndex.
            Try
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMasterDetailView.SelectedItemChanged", "RaiseSelectedItemChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\MasterDetailView\DRAVOLIOMasterDetailView.Events.vb", 37)
            End Try
        End Sub

        Friend Function CreateMasterDetailViewReadinessManifest() As DRAVOLIOMasterDetailViewReadinessManifest
            ' The manifest comes from CreateDefault and does not depend on this instance's items
            ' or state.
            Return DRAVOLIOMasterDetailViewReadinessManifest.CreateDefault()
        End Function


        ''' <summary>
        ''' Per-item text, normalized once in AddItem. The key is read-only; the other properties
        ''' are writable but only the constructor sets them here.
        ''' </summary>
        Private NotInheritable Class MasterDetailItemState
            Friend Sub New(ByVal key As String, ByVal title As String, ByVal subtitle As String, ByVal detailTitle As String, ByVal detailText As String, ByVal badgeText As String)
                Me._Key = key
                Me.Title = title
                Me.Subtitle = subtitle
                Me.DetailTitle = detailTitle
                Me.DetailText = detailText
                Me.BadgeText = badgeText
            End Sub

            Friend ReadOnly Property Key As String

            Friend Property Title As String

            Friend Property Subtitle As String

            Friend Property DetailTitle As String

            Friend Property DetailText As String

            Friend Property BadgeText As String

        End Class


        ''' <summary>
        ''' A drawn row's snapped pixel rect paired with its absolute index into _items, rebuilt on
        ''' every paint.
        ''' </summary>
        Private NotInheritable Class MasterDetailItemHit
            Friend Sub New(ByVal index As Integer, ByVal rect As SKRect)
                Me._Index = index
                Me._Rect = rect
            End Sub

            Friend ReadOnly Property Index As Integer

            Friend ReadOnly Property Rect As SKRect

        End Class

    End Class
End Namespace
