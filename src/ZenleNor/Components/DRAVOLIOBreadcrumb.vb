' Renders a horizontal breadcrumb path of text items on a SkiaSharp canvas, lets the user pick one
' item with the mouse or the keyboard, and raises SelectedIndexChanged when the selection changes.
' Setters and item mutators normalize their input, request a layout refresh and invalidate the
' visual. Render builds the entries that fit, collapsing the leading items behind an ellipsis when
' needed, and draws them with separators in either reading direction. It records each drawn item's
' rectangle and index in _lastItemRects and _lastItemIndices, which hit testing and the focus ring
' then read. Pointer and keyboard handlers therefore act on the most recently painted frame.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports SkiaSharp

Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

    ''' <summary>
    ''' Breadcrumb component.
    ''' 
    ''' Visual contract:
    '''   - optional default "Home" root at the leading edge when no explicit items are supplied
    '''   - low-noise separators between path entries
    '''   - selected item is visually emphasized
    '''   - compact overflow ellipsis in constrained surfaces
    ''' </summary>
    Public NotInheritable Class DRAVOLIOBreadcrumb
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Per-frame description of one drawn slot, with its pixel width already measured. Index is
        ''' the position in _items, or -1 for the ellipsis and the "Home" placeholder, which are
        ''' never hit-testable or selectable.
        ''' </summary>
        Private Structure RenderEntry
            Friend Text As String
            Friend Index As Integer
            Friend WidthPx As Single
        End Structure

        ''' <summary>
        ''' Resolved once when the type is initialized. If ResolveContractOrThrow throws,
        ''' initializing the class fails and no breadcrumb can be created.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOBreadcrumb))

        ''' <summary>
        ''' Holds only non-blank, normalized texts and never more than BreadcrumbTokens.MaxItems
        ''' entries, because SetItems and AddItem both enforce these rules.
        ''' </summary>
        Private ReadOnly _items As New List(Of String)
        ''' <summary>
        ''' A value of -1 means nothing is selected. Every write goes through
        ''' DRAVOLIOBreadcrumbPathPolicy.NormalizeSelectedIndex against the current item count.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _separatorText As String = "›"

        ''' <summary>
        ''' Hover and pressed indices use the same -1 convention as the selection and refer to
        ''' positions in _items. DrawItem reads them to choose the background highlight.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1

        ''' <summary>
        ''' These parallel arrays are rebuilt on every DrawEntries call. Slot i pairs a drawn
        ''' rectangle with its entry index, which may be -1 for non-item entries. They start empty,
        ''' so hit testing finds nothing until the first paint.
        ''' </summary>
        Private _lastItemRects() As SKRect = Array.Empty(Of SKRect)()
        Private _lastItemIndices() As Integer = Array.Empty(Of Integer)()
        ''' <summary>
        ''' Holds the direction of the last paint, so the arrow keys move the selection in the
        ''' visual direction that the user actually sees.
        ''' </summary>
        Private _lastRenderedRtl As Boolean
        Private _lastLayoutPlan As DRAVOLIOBreadcrumbLayoutPlan
        ''' <summary>
        ''' Guards Dispose so the base dispose runs only once.
        ''' </summary>
        Private _disposedLocal As Boolean

        Public Event SelectedIndexChanged As EventHandler

        Public Sub New()
        End Sub

#Region "Fluent Helpers"

        ''' <summary>
        ''' Builds a breadcrumb and, when items are given, loads them through SetItems, so the same
        ''' filtering and cap apply.
        ''' </summary>
        Public Shared Function Create(Optional items As IEnumerable(Of String) = Nothing) As DRAVOLIOBreadcrumb
            Dim breadcrumb As New DRAVOLIOBreadcrumb()

            If items IsNot Nothing Then
                breadcrumb.SetItems(items)
            End If

            Return breadcrumb
        End Function

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                ' Routed through the internal setter, so an out-of-range value is normalized by
                ' the path policy and an unchanged value raises no event.
                SetSelectedIndexInternal(value, raiseChanged:=True)
            End Set
        End Property

        Public ReadOnly Property SelectedText As String
            Get
                ' Returns an empty string both when nothing is selected and when the index is
                ' stale, instead of throwing.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                    Return String.Empty
                End If

                Return _items(_selectedIndex)
            End Get
        End Property

        Public Property SeparatorText As String
            Get
                Return _separatorText
            End Get
            Set(value As String)
                ' The separator is normalized before the comparison, so assigning a value that
                ' normalizes to the current separator causes no relayout or repaint.
                Dim resolved As String = NormalizeSeparatorText(value)
                If String.Equals(_separatorText, resolved, StringComparison.Ordinal) Then
                    Return
                End If

                _separatorText = resolved
                ' The separator's width enters the measured and rendered width, so a new separator
                ' can change the control's size as well as its look.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBreadcrumb.SeparatorText")
                InvalidateVisual()
            End Set
        End Property

        Public Function SetItems(items As IEnumerable(Of String)) As DRAVOLIOBreadcrumb
            ' The list is cleared first, so passing Nothing leaves the breadcrumb empty; it then
            ' renders the "Home" placeholder.
            _items.Clear()

            If items IsNot Nothing Then
                For Each item As String In items
                    Dim resolved As String = NormalizeItemText(item)
                    ' Items that are blank after normalization are skipped and take no slot. For
                    ' example, {"A", "", "B"} stores two items, at positions 0 and 1.
                    If resolved.Length = 0 Then
                        Continue For
                    End If

                    _items.Add(resolved)

                    ' Input beyond BreadcrumbTokens.MaxItems is silently dropped, without any
                    ' error.
                    If _items.Count >= BreadcrumbTokens.MaxItems Then
                        Exit For
                    End If
                Next
            End If

            ' The selection is re-clamped without raising SelectedIndexChanged, even if its value
            ' changes. Pointer state is reset because old hover and pressed indices may now point
            ' at different texts.
            NormalizeSelectionAfterCollectionChange()
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBreadcrumb.SetItems")
            InvalidateVisual()

            Return Me
        End Function

        Public Function AddItem(text As String) As DRAVOLIOBreadcrumb
            Dim resolved As String = NormalizeItemText(text)
            ' A blank item or a full list is ignored, and the instance is still returned, so
            ' chained calls keep working.
            If resolved.Length = 0 Then Return Me
            If _items.Count >= BreadcrumbTokens.MaxItems Then Return Me

            _items.Add(resolved)
            ' Appending never invalidates an existing index, so hover and pressed state are kept
            ' here, unlike in SetItems.
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBreadcrumb.AddItem")
            InvalidateVisual()

            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOBreadcrumb
            If _items.Count = 0 Then Return Me

            _items.Clear()
            ' Unlike SetItems, clearing goes through the internal setter with raiseChanged, so a
            ' previously selected item produces a SelectedIndexChanged event.
            SetSelectedIndexInternal(-1, raiseChanged:=True)
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBreadcrumb.ClearItems")
            InvalidateVisual()

            Return Me
        End Function

        Public Function GetItemText(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then
                Return String.Empty
            End If

            Return _items(index)
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOBreadcrumb
            SelectedIndex = index
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOBreadcrumb
            SetSize(sizeIntent)
            Return Me
        End Function

#End Region

#Region "IMASLayoutParticipant"

        ''' <summary>
        ''' Both layout queries run a full intrinsic measurement and return one part of the result:
        ''' the desired size here and the minimum size below.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

#End Region

#Region "IMASIntrinsicSizeContract"

        Friend Function MeasureIntrinsicSize(
            context As DRAVOLIOSizeContext,
            intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            ' EnsureContext is used here so that a missing size context still yields a usable
            ' measurement context.
            Dim ctx As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim textWidth As Single = MeasureItemsWidthDip(ctx)
            ' The measured text width is clamped between the preferred minimum and maximum. For
            ' example, a text width of 5000 is cut down to PreferredMaxWidthDip, and a single
            ' short item is raised to PreferredMinWidthDip.
            Dim desiredWidth As Single = Math.Max(BreadcrumbTokens.PreferredMinWidthDip, Math.Min(BreadcrumbTokens.PreferredMaxWidthDip, textWidth))
            Dim desiredHeight As Single = BreadcrumbTokens.HeightDip
            Dim desired As New SKSize(desiredWidth, desiredHeight)
            Dim min As New SKSize(BreadcrumbTokens.MinWidthDip, BreadcrumbTokens.MinHeightDip)
            Dim decorationInset As New DRAVOLIOLayoutInset(BreadcrumbTokens.PaddingHorizontalDip, BreadcrumbTokens.PaddingVerticalDip, BreadcrumbTokens.PaddingHorizontalDip, BreadcrumbTokens.PaddingVerticalDip)

            ' The maximum size has unbounded width but a height fixed at HeightDip. The padding
            ' tokens are passed as the decoration inset on all four sides.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                min,
                New SKSize(Single.PositiveInfinity, BreadcrumbTokens.HeightDip),
                intent,
                ctx,
                True,
                False,
                decorationInset,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Estimates the width in DIPs by measuring each text in the Small style, separately from
        ''' the pixel-based CreateEntry. With no items, count becomes 1 and "Home" is measured,
        ''' which matches what is rendered. Example with texts 40 and 10 wide: 16 + max(22, 58) + 19
        ''' + max(22, 28) = 121.
        ''' </summary>
        Private Function MeasureItemsWidthDip(context As DRAVOLIOSizeContext) As Single
            Dim total As Single = 16.0F
            Dim count As Integer = Math.Max(1, _items.Count)

            For i As Integer = 0 To count - 1
                Dim text As String = If(_items.Count = 0, "Home", _items(i))
                Dim textWidth As Single = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context?.IntegrationContext,
                    text,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    Single.PositiveInfinity,
                    False).Size.Width
                total += Math.Max(22.0F, textWidth + 18.0F)
                If i < count - 1 Then total += 19.0F
            Next

            Return total
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A null layout context falls back to the default size context instead of failing.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

#End Region

#Region "Rendering"

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Degenerate bounds draw nothing and leave the previous hit-test arrays untouched.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' The plan supplies every pixel metric for this frame, such as padding, separator
            ' size, radius and DPI. It is built from the live render context, so the pixel sizes
            ' follow the current DPI.
            Dim plan As DRAVOLIOBreadcrumbLayoutPlan = DRAVOLIOBreadcrumbLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            If plan Is Nothing Then Return

            _lastLayoutPlan = plan

            Dim dpi As Single = plan.Dpi
            ' The bounds are snapped first and the padding is removed afterwards, so the content
            ' rectangle, and every item placed in it, starts on snapped coordinates.
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim content As New SKRect(
                bounds.Left + plan.PaddingHorizontalPx,
                bounds.Top + plan.PaddingVerticalPx,
                bounds.Right - plan.PaddingHorizontalPx,
                bounds.Bottom - plan.PaddingVerticalPx)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            Dim isRtl As Boolean = ResolveRightToLeft()
            _lastRenderedRtl = isRtl

            Dim entries As List(Of RenderEntry) = BuildRenderEntries(ctx, content.Width, plan)
            ' DrawEntries must run before DrawFocusRing, because the ring looks up the selected
            ' item in the rectangles that DrawEntries has just stored.
            DrawEntries(canvas, ctx, content, entries, plan, isRtl)
            DrawFocusRing(canvas, ctx, content, plan)
        End Sub

        ''' <summary>
        ''' Decides which entries fit into maxWidthPx. It returns every entry when they fit, or an
        ''' ellipsis followed by the longest suffix of entries that fits. The last entry is always
        ''' kept, even when it alone is wider than the budget.
        ''' </summary>
        Private Function BuildRenderEntries(ctx As JalriRexContext, maxWidthPx As Single, plan As DRAVOLIOBreadcrumbLayoutPlan) As List(Of RenderEntry)
            If plan Is Nothing Then Return New List(Of RenderEntry)()

            Dim allEntries As List(Of RenderEntry) = BuildAllEntries(ctx, plan)
            If allEntries.Count <= 0 Then Return allEntries

            ' In tail-only mode with more than one entry, the result is just the ellipsis and the
            ' last entry. Because of the OrElse, this result is returned whenever the width is
            ' above 1 px, whatever its measured size.
            If plan.CollapseToTailOnly AndAlso allEntries.Count > 1 Then
                Dim compactEntries As New List(Of RenderEntry)()
                compactEntries.Add(CreateEntry("…", -1, ctx, plan))
                compactEntries.Add(allEntries(allEntries.Count - 1))

                If CalculateEntryWidth(compactEntries, plan) <= maxWidthPx OrElse maxWidthPx > 1.0F Then
                    Return compactEntries
                End If
            End If

            If CalculateEntryWidth(allEntries, plan) <= maxWidthPx Then
                Return allEntries
            End If

            Dim overflow As New List(Of RenderEntry)()
            Dim ellipsis As RenderEntry = CreateEntry("…", -1, ctx, plan)
            overflow.Add(ellipsis)

            ' The budget left for tail entries is the width minus the ellipsis and the separator
            ' slot that follows it. For example, a width of 200, an ellipsis of 30, a separator of
            ' 10 and a gap of 4 give 200 - 30 - 10 - 8 = 152.
            Dim budget As Single = Math.Max(0.0F, maxWidthPx - ellipsis.WidthPx - plan.SeparatorWidthPx - plan.SeparatorGapPx * 2.0F)
            Dim tail As New List(Of RenderEntry)()
            Dim tailWidth As Single = 0.0F

            ' Entries are walked from the end, and each is inserted at the front, so the original
            ' order is kept. With the budget of 152 and widths 80, 60 and 70: 70 fits, then 60 +
            ' 18 gives 148, which fits, then 80 + 18 gives 246, which exceeds the budget. The
            ' result is …, 60, 70.
            For i As Integer = allEntries.Count - 1 To 0 Step -1
                Dim width As Single = allEntries(i).WidthPx
                ' Each entry except the first one taken pays for the separator slot between it and
                ' the entry to its right.
                If tail.Count > 0 Then
                    width += plan.SeparatorWidthPx + plan.SeparatorGapPx * 2.0F
                End If

                If tailWidth + width > budget AndAlso tail.Count > 0 Then
                    Exit For
                End If

                ' When even the first entry taken exceeds the budget, it is still kept on its own,
                ' so the current location never disappears.
                If tailWidth + width > budget AndAlso tail.Count = 0 Then
                    tail.Insert(0, allEntries(i))
                    Exit For
                End If

                tail.Insert(0, allEntries(i))
                tailWidth += width
            Next

            overflow.AddRange(tail)
            Return overflow
        End Function

        Private Function BuildAllEntries(ctx As JalriRexContext, plan As DRAVOLIOBreadcrumbLayoutPlan) As List(Of RenderEntry)
            Dim entries As New List(Of RenderEntry)()

            ' An empty breadcrumb shows a single "Home" entry with index -1. It is drawn muted and
            ' cannot be clicked.
            If _items.Count = 0 Then
                entries.Add(CreateEntry("Home", -1, ctx, plan))
                Return entries
            End If

            For i As Integer = 0 To _items.Count - 1
                entries.Add(CreateEntry(_items(i), i, ctx, plan))
            Next

            Return entries
        End Function

        Private Function CreateEntry(
            text As String,
            index As Integer,
            ctx As JalriRexContext,
            plan As DRAVOLIOBreadcrumbLayoutPlan) As RenderEntry

            ' Without a plan there are no metrics, so the entry gets a width of 1 px.
            If plan Is Nothing Then
                Return New RenderEntry() With {
                .Text = If(text, String.Empty),
                .Index = index,
                .WidthPx = 1.0F
            }
            End If

            Dim textWidth As Single = MeasureTextWidthPx(ctx, text)
            ' Each item gets at least 22 DIPs scaled by MetricDpi, or its text width plus padding
            ' on both sides, whichever is larger.
            Dim itemWidth As Single = Math.Max(22.0F * plan.MetricDpi, textWidth + plan.ItemPaddingHorizontalPx * 2.0F)

            Return New RenderEntry() With {
            .Text = If(text, String.Empty),
            .Index = index,
            .WidthPx = itemWidth
        }
        End Function

        ''' <summary>
        ''' Adds up the entry widths plus one separator slot (SeparatorWidthPx + 2 * SeparatorGapPx)
        ''' between each pair of adjacent entries. For example, widths 60 and 70 with a slot of 18
        ''' give 148.
        ''' </summary>
        Private Shared Function CalculateEntryWidth(entries As List(Of RenderEntry), plan As DRAVOLIOBreadcrumbLayoutPlan) As Single
            If entries Is Nothing OrElse entries.Count = 0 Then Return 0.0F

            Dim total As Single = 0.0F
            For i As Integer = 0 To entries.Count - 1
                total += entries(i).WidthPx
                If i < entries.Count - 1 Then
                    total += If(plan Is Nothing, 0.0F, plan.SeparatorWidthPx + plan.SeparatorGapPx * 2.0F)
                End If
            Next

            Return total
        End Function

        Private Sub DrawEntries(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            content As SKRect,
            entries As List(Of RenderEntry),
            plan As DRAVOLIOBreadcrumbLayoutPlan,
            isRtl As Boolean)

            ' The arrays are reset first, so an early return leaves hit testing and the focus ring
            ' with nothing to match, instead of stale rectangles.
            _lastItemRects = Array.Empty(Of SKRect)()
            _lastItemIndices = Array.Empty(Of Integer)()

            If entries Is Nothing OrElse entries.Count = 0 OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim rects As New List(Of SKRect)()
            Dim indices As New List(Of Integer)()
            Dim separator As String = ResolveSeparatorForDirection(isRtl)

            ' In RTL the cursor walks leftward from the right edge, so the first entry of the list
            ' sits at the right edge. The list order stays the same as in LTR; only the placement
            ' is mirrored.
            If isRtl Then
                Dim cursor As Single = content.Right

                For i As Integer = 0 To entries.Count - 1
                    Dim itemRect As New SKRect(cursor - entries(i).WidthPx, content.Top, cursor, content.Bottom)
                    DrawItem(canvas, ctx, itemRect, entries(i), plan)
                    rects.Add(itemRect)
                    indices.Add(entries(i).Index)
                    cursor = itemRect.Left

                    If i < entries.Count - 1 Then
                        ' Each separator slot has the same width that CalculateEntryWidth counted,
                        ' so the drawn layout matches the fitting computation.
                        Dim separatorRect As New SKRect(cursor - (plan.SeparatorWidthPx + plan.SeparatorGapPx * 2.0F), content.Top, cursor, content.Bottom)
                        DrawSeparator(canvas, ctx, separatorRect, separator, plan)
                        cursor = separatorRect.Left
                    End If
                Next
            Else
                Dim cursor As Single = content.Left

                For i As Integer = 0 To entries.Count - 1
                    Dim itemRect As New SKRect(cursor, content.Top, cursor + entries(i).WidthPx, content.Bottom)
                    DrawItem(canvas, ctx, itemRect, entries(i), plan)
                    rects.Add(itemRect)
                    indices.Add(entries(i).Index)
                    cursor = itemRect.Right

                    If i < entries.Count - 1 Then
                        Dim separatorRect As New SKRect(cursor, content.Top, cursor + (plan.SeparatorWidthPx + plan.SeparatorGapPx * 2.0F), content.Bottom)
                        DrawSeparator(canvas, ctx, separatorRect, separator, plan)
                        cursor = separatorRect.Right
                    End If
                Next
            End If

            ' The ellipsis is stored too, but with index -1, which HitIndex skips and which never
            ' equals the selection.
            _lastItemRects = rects.ToArray()
            _lastItemIndices = indices.ToArray()
        End Sub

        Private Sub DrawItem(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            itemRect As SKRect,
            entry As RenderEntry,
            plan As DRAVOLIOBreadcrumbLayoutPlan)

            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            If itemRect.Width <= 1.0F OrElse itemRect.Height <= 1.0F Then Return

            Dim bounds As SKRect = PixelSnap.SnapRect(itemRect, dpi)
            ' Entries with a negative index never count as active, hovered or pressed. This is
            ' what keeps the ellipsis and "Home" free of highlights.
            Dim active As Boolean = entry.Index >= 0 AndAlso entry.Index = _selectedIndex
            Dim hovered As Boolean = entry.Index >= 0 AndAlso entry.Index = _hoverIndex
            Dim pressed As Boolean = entry.Index >= 0 AndAlso entry.Index = _pressedIndex

            ' The background alpha is chosen by priority: pressed first, then selected, then
            ' hovered. An alpha of zero draws no background at all.
            Dim bgAlpha As Byte = 0
            If pressed Then
                bgAlpha = BreadcrumbTokens.ItemPressedAlpha
            ElseIf active Then
                bgAlpha = BreadcrumbTokens.ItemSelectedAlpha
            ElseIf hovered Then
                bgAlpha = BreadcrumbTokens.ItemHoverAlpha
            End If

            If bgAlpha > 0 Then
                Dim accent As SKColor = ResolveAccentColor(ctx)
                Dim bg As SKColor = accent.WithAlpha(bgAlpha)
                Dim radius As Single = PixelSnap.SafeRadius(plan.ItemRadiusPx)

                Using fill As New SKPaint()
                    fill.IsAntialias = True
                    fill.Style = SKPaintStyle.Fill
                    fill.Color = bg
                    canvas.DrawRoundRect(bounds, radius, radius, fill)
                End Using
            End If

            ' Text is inset by the item padding. When the remaining width is 1 px or less, only
            ' the background is drawn.
            Dim textRect As New SKRect(
                bounds.Left + plan.ItemPaddingHorizontalPx,
                bounds.Top,
                bounds.Right - plan.ItemPaddingHorizontalPx,
                bounds.Bottom)
            If textRect.Width <= 1.0F Then Return

            ' An index below 0 selects the overflow color, so both the ellipsis and "Home" take
            ' the muted overflow alpha.
            Dim textColor As SKColor = ResolveTextColor(ctx, active, entry.Index < 0, Me.Enabled)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                entry.Text,
                textRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                textColor,
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Draws the separator text centered in its slot, using the same Small text style and text
        ''' parameters as the items, in the separator color.
        ''' </summary>
        Private Sub DrawSeparator(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            bounds As SKRect,
            separatorText As String,
            plan As DRAVOLIOBreadcrumbLayoutPlan)

            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                separatorText,
                bounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                ResolveSeparatorColor(ctx),
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        Private Sub DrawFocusRing(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            content As SKRect,
            plan As DRAVOLIOBreadcrumbLayoutPlan)

            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            ' The ring is drawn only when the control has keyboard focus and something is
            ' selected. It is also skipped when the selected item was collapsed into the ellipsis,
            ' because then no stored index matches.
            If (Not Me.HasKeyboardFocus) OrElse _selectedIndex < 0 OrElse _lastItemRects Is Nothing Then Return

            For i As Integer = 0 To _lastItemRects.Length - 1
                If i >= _lastItemIndices.Length OrElse _lastItemIndices(i) <> _selectedIndex Then Continue For

                Dim focusRect As SKRect = PixelSnap.SnapRect(_lastItemRects(i), dpi)
                ' The ring is inflated outward by FocusInflatePx. Its corner radius grows by the
                ' same amount, so it stays concentric with the item background.
                focusRect.Inflate(plan.FocusInflatePx, plan.FocusInflatePx)
                Dim focusRadius As Single = PixelSnap.SafeRadius(plan.ItemRadiusPx + plan.FocusInflatePx)

                Using ring As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = plan.FocusStrokePx,
                    .Color = ResolveAccentColor(ctx).WithAlpha(BreadcrumbTokens.FocusAlpha)
                }
                    canvas.DrawRoundRect(focusRect, focusRadius, focusRadius, ring)
                End Using

                Exit For
            Next
        End Sub

#End Region

#Region "Pointer and keyboard"

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim index As Integer = HitIndex(ptPx)
            ' Invalidates only when the hovered index actually changes, so moving within one item,
            ' or within non-item space, causes no repaint.
            If index = _hoverIndex Then Return

            _hoverIndex = index
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim index As Integer = HitIndex(ptPx)
            ' Presses outside any real item are not consumed, including presses on the ellipsis,
            ' on "Home" and on separators.
            If index < 0 Then Return False

            RequestFocus()
            _pressedIndex = index
            _hoverIndex = index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            ' The pressed index is captured and then cleared, so every left-button release ends
            ' the pressed look, wherever it happens.
            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1

            Dim index As Integer = HitIndex(ptPx)

            ' The selection changes only when the release lands on the same item as the press.
            ' Dragging off the item before releasing cancels the selection.
            If pressed >= 0 AndAlso pressed = index Then
                SetSelectedIndexInternal(index, raiseChanged:=True)
                InvalidateVisual()
                Return True
            End If

            ' A release that ends a press elsewhere is still consumed, and the control repaints to
            ' drop the pressed highlight.
            If pressed >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Skips the repaint when there is no hover or pressed state to clear.
            If _hoverIndex = -1 AndAlso _pressedIndex = -1 Then Return

            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' With no items, keys are not handled, which matches WantsKeyboardFocus refusing focus in
        ''' that case.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If _items.Count <= 0 Then Return False

            Select Case keyCode
                Case Keys.Left
                    ' Left and Right are swapped when the last paint was RTL, so each arrow moves
                    ' toward the item that lies visually in that direction.
                    MoveSelection(If(_lastRenderedRtl, 1, -1))
                    Return True

                Case Keys.Right
                    MoveSelection(If(_lastRenderedRtl, -1, 1))
                    Return True

                Case Keys.Home
                    SetSelectedIndexInternal(0, raiseChanged:=True)
                    Return True

                Case Keys.End
                    SetSelectedIndexInternal(_items.Count - 1, raiseChanged:=True)
                    Return True

                Case Keys.Enter, Keys.Space
                    ' The current index is passed again, and the internal setter returns early
                    ' when the value is unchanged.
                    SetSelectedIndexInternal(_selectedIndex, raiseChanged:=True)
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' An empty breadcrumb, which shows only the placeholder, a hidden breadcrumb and a
            ' disabled breadcrumb all decline keyboard focus. Pointer focus follows the same rule.
            Return Me.Visible AndAlso Me.Enabled AndAlso _items.Count > 0
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Hit testing uses the rectangles from the last paint. It returns the first real item
        ''' whose rectangle contains the point, and -1 for separators, the ellipsis, empty space and
        ''' unpainted states.
        ''' </summary>
        Private Function HitIndex(ptPx As SKPoint) As Integer
            If _lastItemRects Is Nothing OrElse _lastItemIndices Is Nothing Then Return -1

            For i As Integer = 0 To _lastItemRects.Length - 1
                If i >= _lastItemIndices.Length Then Exit For

                If _lastItemIndices(i) >= 0 AndAlso _lastItemRects(i).Contains(ptPx.X, ptPx.Y) Then
                    Return _lastItemIndices(i)
                End If
            Next

            Return -1
        End Function

        Private Sub MoveSelection(delta As Integer)
            If _items.Count <= 0 Then Return
            ' DRAVOLIOBreadcrumbPathPolicy.ResolveMoveIndex computes the target from the current
            ' index, the step and the item count, and the internal setter normalizes the result
            ' again.
            SetSelectedIndexInternal(DRAVOLIOBreadcrumbPathPolicy.ResolveMoveIndex(_selectedIndex, delta, _items.Count), raiseChanged:=True)
        End Sub

        Private Sub SetSelectedIndexInternal(value As Integer, raiseChanged As Boolean)
            Dim resolved As Integer = NormalizeIndex(value)
            ' Leaving early on an unchanged value means no event is raised and no repaint happens
            ' for redundant assignments.
            If _selectedIndex = resolved Then Return

            _selectedIndex = resolved

            If raiseChanged Then
                ' The field is updated before the event is raised, so handlers that read
                ' SelectedIndex or SelectedText see the new value.
                RaiseSelectedIndexChangedSafe()
            End If

            InvalidateVisual()
        End Sub

        Private Function NormalizeIndex(value As Integer) As Integer
            Return DRAVOLIOBreadcrumbPathPolicy.NormalizeSelectedIndex(value, _items.Count)
        End Function

        Private Sub NormalizeSelectionAfterCollectionChange()
            ' Only the field is clamped here; no event is raised and no repaint happens, because
            ' the callers invalidate on their own.
            _selectedIndex = DRAVOLIOBreadcrumbPathPolicy.NormalizeSelectedIndex(_selectedIndex, _items.Count)
        End Sub

        Private Sub ResetPointerState()
            _hoverIndex = -1
            _pressedIndex = -1
        End Sub

        ''' <summary>
        ''' Exceptions thrown by SelectedIndexChanged handlers are passed to
        ''' DRAVOLIOExceptionSilencer.SwallowInputBoundary instead of propagating into the pointer
        ''' or keyboard path that caused the change.
        ''' </summary>
        Private Sub RaiseSelectedIndexChangedSafe()
            Try
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOBreadcrumb.SelectedIndexChanged",
                    NameOf(RaiseSelectedIndexChangedSafe),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Breadcrumb\DRAVOLIOBreadcrumb.vb",
                    668)
            End Try
        End Sub

#End Region

#Region "Theme and text helpers"

        Private Function MeasureTextWidthPx(ctx As JalriRexContext, text As String) As Single
            ' Without typography, or without a paint, the width falls back to 7 px per character
            ' with a minimum of 1. For example, "Docs" gives 28 and an empty text gives 1.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return Math.Max(1.0F, If(text, String.Empty).Length * 7.0F)
            End If

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolvePrimaryTextColor(ctx))
            If paint Is Nothing Then
                Return Math.Max(1.0F, If(text, String.Empty).Length * 7.0F)
            End If

            ' Shaped-text measurement uses the Small style, the same style the items are drawn
            ' with, so the measured widths match the drawn text.
            Return Math.Max(1.0F, DRAVOLIOShapedText.MeasureWidth(If(text, String.Empty), paint))
        End Function

        Friend Shared Function CreateBreadcrumbReadinessManifest() As DRAVOLIOBreadcrumbReadinessManifest
            Return DRAVOLIOBreadcrumbReadinessManifest.CreateCurrent()
        End Function

        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOBreadcrumbPathPolicy.ResolveRightToLeft()
        End Function

        Private Function ResolveSeparatorForDirection(isRtl As Boolean) As String
            Return DRAVOLIOBreadcrumbPathPolicy.ResolveSeparatorForDirection(_separatorText, isRtl)
        End Function

        Private Shared Function NormalizeItemText(value As String) As String
            Return DRAVOLIOBreadcrumbPathPolicy.NormalizeItemText(value)
        End Function

        Private Shared Function NormalizeSeparatorText(value As String) As String
            Return DRAVOLIOBreadcrumbPathPolicy.NormalizeSeparatorText(value)
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If

            Return ZenleNor.Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.MutedText
            End If

            Return SKColors.Gray
        End Function

        ''' <summary>
        ''' The accent color is taken from the brand primary color when present, then from the
        ''' semantic Info color, and finally falls back to DodgerBlue.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return SKColors.DodgerBlue
        End Function

        ''' <summary>
        ''' The checks run in priority order: a disabled control overrides everything, overflow and
        ''' placeholder entries come next, then the selected item. A missing context gives plain
        ''' gray.
        ''' </summary>
        Private Shared Function ResolveTextColor(ctx As JalriRexContext, active As Boolean, overflow As Boolean, enabled As Boolean) As SKColor
            If ctx Is Nothing Then Return SKColors.Gray
            If Not enabled Then Return ResolveMutedTextColor(ctx).WithAlpha(BreadcrumbTokens.DisabledTextAlpha)
            If overflow Then Return ResolveMutedTextColor(ctx).WithAlpha(BreadcrumbTokens.OverflowTextAlpha)
            If active Then Return ResolveAccentColor(ctx).WithAlpha(BreadcrumbTokens.TextAlpha)
            Return ResolvePrimaryTextColor(ctx).WithAlpha(BreadcrumbTokens.TextAlpha)
        End Function

        Private Shared Function ResolveSeparatorColor(ctx As JalriRexContext) As SKColor
            Return ResolveMutedTextColor(ctx).WithAlpha(BreadcrumbTokens.SeparatorAlpha)
        End Function

#End Region

#Region "Dispose"

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The flag is set before calling the base, so a second Dispose call returns
            ' immediately and never reaches MyBase.Dispose again.
            If _disposedLocal Then Return
            _disposedLocal = True

            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class

End Namespace
