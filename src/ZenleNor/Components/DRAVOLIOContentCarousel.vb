' Implements a self-drawn content carousel control. Apps supply item keys and text, and the
' control draws everything on a SkiaSharp canvas. Each Render pass resolves a responsive layout
' plan, draws the header, stage and footer, and rebuilds the list of hit rectangles. The mouse,
' wheel and keyboard handlers test against that list and change the selection through
' SetSelectedIndex. SetSelectedIndex starts a motion timeline whose frame callbacks update the
' shared progress fields that the next render reads to cross-fade the outgoing and incoming center
' cards.
Namespace ZenleNor.Components
    ''' <summary>
    ''' A sealed carousel control that joins the composition layout and reports an intrinsic size.
    ''' All item state, pointer state and animation state live in the private fields below and are
    ''' only changed on the control's own calls and event handlers.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOContentCarousel
        Inherits Controls.DRAVOLIOControlBase
        Implements Composition.IMASLayoutParticipant
        Implements Layout.IMASIntrinsicSizeContract

        '==============================================================
        ' DRAVOLIOContentCarousel
        '--------------------------------------------------------------
        ' Architecture role:
        '   • Standard DRAVOLIO visual carousel/content rotator.
        '   • All visual content drawing stays inside this component.
        '   • Apps provide item keys/titles/descriptions only.
        '==============================================================

        Private Enum CarouselHitKind
            ''' <summary>
            ''' Used for hover and pressed state to mean the pointer is over nothing clickable.
            ''' </summary>
            None = 0
            PreviousButton = 1
            NextButton = 2
            Item = 3
            Indicator = 4
        End Enum

        ''' <summary>
        ''' An immutable record of one clickable rectangle produced while drawing. Index is the item
        ''' index for Item hits, the indicator position for Indicator hits, and -1 for the previous
        ''' and next buttons.
        ''' </summary>
        Private NotInheritable Class CarouselHit
            Friend Sub New(ByVal kind As CarouselHitKind, ByVal index As Integer, ByVal rect As SkiaSharp.SKRect)
                Me.Kind = kind
                Me.Index = index
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property Kind As CarouselHitKind
            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property Rect As SkiaSharp.SKRect
        End Class

        ''' <summary>
        ''' Holds one item's key and display text. Key is fixed at construction and is the identity
        ''' used for duplicate checks and lookups. The text fields are settable, but in this class
        ''' they are only set by the constructor.
        ''' </summary>
        Private NotInheritable Class CarouselItemState
            Friend Sub New(ByVal key As String, ByVal title As String, ByVal subtitle As String, ByVal detail As String)
                Me.Key = key
                Me.Title = title
                Me.Subtitle = subtitle
                Me.Detail = detail
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Title As String
            Friend Property Subtitle As String
            Friend Property Detail As String
        End Class

        ''' <summary>
        ''' Draws the shared card background. It is disposed together with the control in Dispose.
        ''' </summary>
        Private ReadOnly _primitives As New Rendering.DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Resolved once for the type and shared by every instance. It is passed to card-surface
        ''' drawing and to both focus policy checks.
        ''' </summary>
        Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOContentCarousel))
        ''' <summary>
        ''' Items in display order. The list index is the selection index and the indicator
        ''' position.
        ''' </summary>
        Private ReadOnly _items As New List(Of CarouselItemState)()
        ''' <summary>
        ''' Rebuilt on every Render in drawing order. Between renders the mouse handlers test
        ''' against these rectangles from the last frame.
        ''' </summary>
        Private ReadOnly _hits As New List(Of CarouselHit)()

        Private _title As String = "Content carousel"
        ''' <summary>
        ''' Stays -1 while there are no items. AddItem sets it to 0 for the first item, and
        ''' ClearItems resets it to -1.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Hover and pressed state pair a hit kind with an index. Only the kind is read when
        ''' painting the navigation buttons.
        ''' </summary>
        Private _hoverKind As CarouselHitKind = CarouselHitKind.None
        Private _hoverIndex As Integer = -1
        Private _pressedKind As CarouselHitKind = CarouselHitKind.None
        Private _pressedIndex As Integer = -1
        Private _isLooping As Boolean = True
        ''' <summary>
        ''' The running selection animation, or Nothing when idle. CancelSelectionMotion disposes it
        ''' before a new one is created.
        ''' </summary>
        Private _selectionMotionRunner As Motion.DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' The outgoing and incoming item indexes of the running transition. Both are -1 when idle,
        ''' and IsSelectionMotionActive checks them against the current item count.
        ''' </summary>
        Private _motionFromIndex As Integer = -1
        Private _motionToIndex As Integer = -1
        ''' <summary>
        ''' Rises from 0 to 1 during a transition, and 1 means no transition is drawn. It doubles as
        ''' the incoming card's opacity.
        ''' </summary>
        Private _motionProgress As Single = 1.0F
        ''' <summary>
        ''' 1 or -1. It sets which way the cards slide horizontally during a transition.
        ''' </summary>
        Private _motionDirection As Integer = 1
        Private _contentRect As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
        ''' <summary>
        ''' The stage rectangle from the last render. It is read between renders by OnMouseDown and
        ''' WantsPointerWheel.
        ''' </summary>
        Private _stageRect As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
        Private _lastDpi As Single = 1.0F

        Public Sub New()
        End Sub

        Public Shared Function Create(Optional ByVal title As String = Nothing) As DRAVOLIOContentCarousel
            ' The object initializer writes the private field directly, so a title set here skips
            ' the Title setter's layout refresh and repaint.
            Return New DRAVOLIOContentCarousel() With {._title = DRAVOLIOContentCarouselPolicy.NormalizeTitle(title)}
        End Function

        Public Event ContentCarouselChanged As EventHandler
        Public Event SelectedItemChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOContentCarouselPolicy.NormalizeTitle(value)
                ' Compares the normalized value ordinally, so a value that normalizes to the
                ' current title causes no layout refresh or repaint.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' A title change asks the host to re-run layout before the repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOContentCarousel) & ".Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property IsLooping As Boolean
            Get
                Return _isLooping
            End Get
            Set(value As Boolean)
                ' Looping changes only which neighbours are drawn and how moves wrap at the ends,
                ' so a repaint is enough and no layout refresh is requested.
                If _isLooping = value Then Return
                _isLooping = value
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
                ' Returns an empty string rather than throwing when nothing is selected or the
                ' index is out of range.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return String.Empty
                Return _items(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' Built from the item count and raw selection index, and shown in the header when
                ' the plan allows it.
                Return DRAVOLIOContentCarouselPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Returns a read-only wrapper around a fresh list, so later AddItem or ClearItems calls do
        ''' not change a list that was already returned.
        ''' </summary>
        Public Function GetItemKeys() As IReadOnlyList(Of String)
            Dim keys As New List(Of String)()
            For Each item As CarouselItemState In _items
                keys.Add(item.Key)
            Next
            Return New ObjectModel.ReadOnlyCollection(Of String)(keys)
        End Function

        Public Function AddItem(ByVal itemKey As String, ByVal title As String, Optional ByVal subtitle As String = Nothing, Optional ByVal detail As String = Nothing) As DRAVOLIOContentCarousel
            ' Once MaxItems is reached, further adds are ignored silently and the call still
            ' returns Me for chaining.
            If _items.Count >= Values.ContentCarouselTokens.MaxItems Then Return Me
            ' NormalizeKey receives the fallback stem "item" and the 1-based position the new item
            ' would take, in case the given key is unusable.
            Dim key As String = DRAVOLIOContentCarouselPolicy.NormalizeKey(itemKey, "item", _items.Count + 1)
            ' A duplicate key is ignored without error. Keys are matched trimmed and
            ' case-insensitively through FindItemIndex.
            If FindItemIndex(key) >= 0 Then Return Me
            _items.Add(New CarouselItemState(key, DRAVOLIOContentCarouselPolicy.NormalizeItemTitle(title), DRAVOLIOContentCarouselPolicy.NormalizeSubtitle(subtitle), DRAVOLIOContentCarouselPolicy.NormalizeDetail(detail)))
            ' The first item added becomes selected. This raises only ContentCarouselChanged, not
            ' SelectedItemChanged.
            If _selectedIndex < 0 Then _selectedIndex = 0
            NormalizeSelection()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOContentCarousel) & ".AddItem")
            InvalidateVisual()
            ' Raised after layout and repaint requests, so handlers see the new ItemCount.
            RaiseContentCarouselChangedSafe()
            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOContentCarousel
            ' An already empty carousel raises no events.
            If _items.Count = 0 Then Return Me
            ' The running transition is cancelled before the list is emptied, so no frame refers
            ' to removed indexes.
            CancelSelectionMotion()
            _items.Clear()
            _selectedIndex = -1
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOContentCarousel) & ".ClearItems")
            InvalidateVisual()
            RaiseContentCarouselChangedSafe()
            ' Both events fire because clearing also drops the selection to -1.
            RaiseSelectedItemChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Returns False for an unknown or blank key and leaves the selection unchanged. A known
        ''' key selects through SetSelectedIndex with no step direction, so the slide direction
        ''' follows index order.
        ''' </summary>
        Public Function SelectItem(ByVal itemKey As String) As Boolean
            Dim index As Integer = FindItemIndex(itemKey)
            If index < 0 Then Return False
            SetSelectedIndex(index, True)
            Return True
        End Function

        Public Function MovePrevious() As DRAVOLIOContentCarousel
            ' MoveBy passes the step sign into the transition, so wrapping from the first item to
            ' the last still slides backward.
            MoveBy(-1)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIOContentCarousel
            MoveBy(1)
            Return Me
        End Function

        Public Function MoveFirst() As DRAVOLIOContentCarousel
            ' Home-style jumps pass no step direction, so the slide follows plain index order.
            ' Out-of-range values are clamped inside SetSelectedIndex.
            SetSelectedIndex(0, True)
            Return Me
        End Function

        Public Function MoveLast() As DRAVOLIOContentCarousel
            SetSelectedIndex(_items.Count - 1, True)
            Return Me
        End Function

        ''' <summary>
        ''' Chaining wrappers route through the property setters so that their change checks,
        ''' repaints and layout refreshes still apply.
        ''' </summary>
        Public Function WithLooping(ByVal value As Boolean) As DRAVOLIOContentCarousel
            IsLooping = value
            Return Me
        End Function

        Public Function WithTitle(ByVal value As String) As DRAVOLIOContentCarousel
            Title = value
            Return Me
        End Function

        Public Function WithSize(ByVal sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOContentCarousel
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Layout queries use the preferred size of the same intrinsic measurement that the
        ''' intrinsic size contract reports.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Uses the same measurement as the preferred size, taking its minimum instead.
        ''' </summary>
        Friend Function GetMinLayoutSize(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(ByVal context As Composition.DRAVOLIOLayoutMeasureContext) As Layout.DRAVOLIOSizeContext
            ' A missing layout context falls back to the context that EnsureContext builds from
            ' Nothing.
            Return If(context Is Nothing, Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing), context.ToSizeContext())
        End Function

        ''' <summary>
        ''' The measurement uses fixed base sizes of 820 by 390 desired and 260 by 180 minimum, a
        ''' third fixed size, and a 16-unit inset on every side. It does not depend on item count or
        ''' text. DRAVOLIOSizeResolver combines these with the size intent and context to produce
        ''' the result.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As Layout.DRAVOLIOSizeContext, ByVal intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizingContext As Layout.DRAVOLIOSizeContext = Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desired As New SkiaSharp.SKSize(820.0F, 390.0F)
            Dim minimum As New SkiaSharp.SKSize(260.0F, 180.0F)
            Return Layout.DRAVOLIOSizeResolver.FromMeasured(desired, minimum, New SkiaSharp.SKSize(1260.0F, 640.0F), intent, sizingContext, True, True, New Layout.DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F), Layout.DRAVOLIOLayoutInset.Empty, Layout.DRAVOLIOLayoutInset.Empty, False)
        End Function

        Protected Overrides Sub Render(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal pixelBounds As SkiaSharp.SKRect)
            ' Skips drawing when there is no canvas or theme context, or when the bounds are at
            ' most one pixel in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
            ' Records the DPI used by this frame.
            _lastDpi = dpi
            ' Snapping to whole device pixels can shrink the rectangle, so the size check is
            ' repeated after snapping.
            Dim bounds As SkiaSharp.SKRect = General.PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The responsive context is resolved from the theme, the snapped bounds, the size
            ' intent and the plan's thresholds. The plan then fixes every size and visibility flag
            ' used by the draw methods below.
            Dim responsiveContext = Layout.DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOContentCarouselLayoutPlan.Thresholds)
            Dim plan As DRAVOLIOContentCarouselLayoutPlan = DRAVOLIOContentCarouselLayoutPlan.Create(responsiveContext)

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, Theming.DRAVOLIOCardVisualStyle.Secondary)
            ' Content is the card surface minus the plan's inset, snapped again. A content
            ' rectangle too small to use stops drawing after the background.
            _contentRect = General.PixelSnap.SnapRect(Inset(bounds, plan.ContentInsetPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Hit rectangles are rebuilt from scratch each frame, in the same order as the drawing
            ' that follows.
            _hits.Clear()
            Dim isRtl As Boolean = DRAVOLIOContentCarouselPolicy.ResolveRightToLeft()
            Dim accent As SkiaSharp.SKColor = DRAVOLIOContentCarouselPolicy.ResolveAccentColor(ctx)

            ' The order matters for hit testing. Stage hits (side cards, center card, nav buttons)
            ' are added before footer indicator hits, and HitTest prefers the last match.
            DrawHeader(canvas, ctx, _contentRect, dpi, plan, accent, isRtl)
            DrawStage(canvas, ctx, _contentRect, dpi, plan, accent, isRtl)
            DrawFooter(canvas, ctx, _contentRect, dpi, plan, accent, isRtl)
        End Sub

        Private Sub DrawHeader(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal content As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal isRtl As Boolean)
            ' Nothing is drawn when the plan hides the header or gives it no usable height.
            If plan Is Nothing OrElse Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 1.0F Then Return
            Dim headerRect As New SkiaSharp.SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, headerRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOContentCarouselPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left))
            If Not plan.ShowHeaderSummary Then Return

            ' The summary takes at most 250 device-independent units scaled by DPI and chrome
            ' scale, and never more than 42 percent of the header. For example, at DPI 1 with
            ' scale 1 and a 500 px header, the result is min(250, 210) = 210 px.
            Dim summaryWidth As Single = Math.Min(250.0F * dpi * plan.ResponsiveProfile.ChromeScale, headerRect.Width * 0.42F)
            If summaryWidth <= 1.0F Then Return
            ' The summary sits on the side opposite the title: right-aligned at the right edge for
            ' left-to-right, left-aligned at the left edge for right-to-left. It is drawn over the
            ' title's rectangle.
            Dim summaryRect As SkiaSharp.SKRect = If(isRtl, New SkiaSharp.SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom), New SkiaSharp.SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Left, Values.TypographyTextPrimitives.TextAlign.Right))
        End Sub

        Private Sub DrawStage(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal content As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal isRtl As Boolean)
            If plan Is Nothing Then Return
            ' The stage gap is added only next to a header or footer with positive height. For
            ' example, with content top 0, header 40 and gap 12, the stage starts at 52.
            Dim top As Single = content.Top + plan.HeaderHeightPx + If(plan.HeaderHeightPx > 0.0F, plan.StageGapPx, 0.0F)
            Dim bottom As Single = content.Bottom - plan.FooterHeightPx - If(plan.FooterHeightPx > 0.0F, plan.StageGapPx, 0.0F)
            ' Stored for the pointer handlers, which test against the stage outside Render.
            _stageRect = General.PixelSnap.SnapRect(New SkiaSharp.SKRect(content.Left, top, content.Right, bottom), dpi)
            If _stageRect.Width <= 1.0F OrElse _stageRect.Height <= 1.0F Then Return

            ' The stage background is a translucent accent fill plus a thin accent outline at
            ' least one pixel wide.
            Using fill As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Fill, .Color = accent.WithAlpha(Values.ContentCarouselTokens.StageFillAlpha)}
                canvas.DrawRoundRect(_stageRect, plan.CardRadiusPx, plan.CardRadiusPx, fill)
            End Using
            Using stroke As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(64)}
                canvas.DrawRoundRect(_stageRect, plan.CardRadiusPx, plan.CardRadiusPx, stroke)
            End Using

            ' With no items, only placeholder text is drawn, and no hits are added for the stage.
            If _items.Count = 0 Then
                Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No carousel items yet", _stageRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx).WithAlpha(Values.ContentCarouselTokens.EmptyTextAlpha), Values.TypographyTextPrimitives.TextAlign.Center)
                Return
            End If

            ' Clamps the selection before reading it. If clamping changes the index, any running
            ' transition is cancelled.
            NormalizeSelection()
            ' Side cards are drawn first so that the center card and nav buttons paint over them
            ' and win hit tests where they overlap.
            If plan.ShowSideCards Then DrawSideCards(canvas, ctx, _stageRect, dpi, plan, accent, isRtl)
            ' While a transition runs, both the outgoing and the incoming card are drawn.
            ' Otherwise only the selected card is drawn.
            If IsSelectionMotionActive() Then
                DrawTransitioningCenterCards(canvas, ctx, _stageRect, dpi, plan, accent, isRtl)
            Else
                DrawCenterCard(canvas, ctx, _stageRect, dpi, plan, accent, isRtl)
            End If
            If plan.ShowNavButtons Then DrawNavigationButtons(canvas, ctx, _stageRect, dpi, plan, accent, isRtl)
        End Sub

        Private Sub DrawSideCards(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal stage As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal isRtl As Boolean)
            ' With one item there are no neighbours to show.
            If _items.Count <= 1 Then Return
            Dim previousIndex As Integer = DRAVOLIOContentCarouselPolicy.MoveIndex(_selectedIndex, -1, _items.Count, _isLooping)
            Dim nextIndex As Integer = DRAVOLIOContentCarouselPolicy.MoveIndex(_selectedIndex, 1, _items.Count, _isLooping)
            ' When MoveIndex returns the selected index itself without looping, there is no
            ' neighbour on that side, so the slot is left empty.
            If previousIndex = _selectedIndex AndAlso Not _isLooping Then previousIndex = -1
            If nextIndex = _selectedIndex AndAlso Not _isLooping Then nextIndex = -1

            ' Both side cards share one width and a height scaled from the stage. They are
            ' centered vertically and inset from the stage edges.
            Dim sideWidth As Single = ResolveSideCardWidth(stage, dpi, plan)
            Dim sideHeight As Single = stage.Height * plan.SideCardScale
            Dim sideY As Single = stage.MidY - sideHeight / 2.0F
            Dim sideInset As Single = plan.SideCardEdgeInsetPx
            ' previousRect is always the left slot and nextRect the right slot, whatever the
            ' reading direction.
            Dim previousRect As New SkiaSharp.SKRect(stage.Left + sideInset, sideY, stage.Left + sideInset + sideWidth, sideY + sideHeight)
            Dim nextRect As New SkiaSharp.SKRect(stage.Right - sideInset - sideWidth, sideY, stage.Right - sideInset, sideY + sideHeight)

            ' In right-to-left mode the next item goes in the left slot and the previous item in
            ' the right slot.
            Dim leftIndex As Integer = If(isRtl, nextIndex, previousIndex)
            Dim rightIndex As Integer = If(isRtl, previousIndex, nextIndex)
            If leftIndex >= 0 Then DrawAdjacentSlideCard(canvas, ctx, previousRect, dpi, plan, accent, leftIndex)
            If rightIndex >= 0 Then DrawAdjacentSlideCard(canvas, ctx, nextRect, dpi, plan, accent, rightIndex)
        End Sub

        Private Sub DrawAdjacentSlideCard(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal rect As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal index As Integer)
            ' Out-of-range indexes, including the -1 used for an empty slot, draw nothing and add
            ' no hit.
            If index < 0 OrElse index >= _items.Count Then Return
            Using fill As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Fill, .Color = accent.WithAlpha(Values.ContentCarouselTokens.SideCardAlpha)}
                canvas.DrawRoundRect(rect, plan.CardRadiusPx, plan.CardRadiusPx, fill)
            End Using
            Using stroke As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(Values.ContentCarouselTokens.SideCardStrokeAlpha)}
                canvas.DrawRoundRect(rect, plan.CardRadiusPx, plan.CardRadiusPx, stroke)
            End Using
            ' Padding is the plan's card padding, capped at 12 units scaled by DPI and chrome
            ' scale, so narrow side cards keep room for text.
            Dim slideContentRect As SkiaSharp.SKRect = Inset(rect, Math.Min(plan.CardPaddingPx, 12.0F * dpi * plan.ResponsiveProfile.ChromeScale))
            Dim item As CarouselItemState = _items(index)
            ' The title band runs from 18 units above the card's vertical middle to 2 units below
            ' it. The subtitle band begins 3 units under the title and is 19 units tall.
            Dim titleRect As New SkiaSharp.SKRect(slideContentRect.Left, slideContentRect.MidY - 18.0F * dpi, slideContentRect.Right, slideContentRect.MidY + 2.0F * dpi)
            Dim subtitleRect As New SkiaSharp.SKRect(slideContentRect.Left, titleRect.Bottom + 3.0F * dpi, slideContentRect.Right, titleRect.Bottom + 22.0F * dpi)
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Label, DRAVOLIOContentCarouselPolicy.ResolvePrimaryTextColor(ctx).WithAlpha(Values.ContentCarouselTokens.SideCardTextAlpha), Values.TypographyTextPrimitives.TextAlign.Center)
            If item.Subtitle.Length > 0 Then Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Subtitle, subtitleRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx).WithAlpha(150), Values.TypographyTextPrimitives.TextAlign.Center)
            ' A side card is clickable and selects its item on release.
            _hits.Add(New CarouselHit(CarouselHitKind.Item, index, rect))
        End Sub

        Private Sub DrawCenterCard(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal stage As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal isRtl As Boolean)
            ' The idle center card is drawn at full opacity with no offset, and it registers a
            ' hit.
            DrawCenterCardAtIndex(canvas, ctx, stage, dpi, plan, accent, isRtl, _selectedIndex, 0.0F, 1.0F, True)
        End Sub

        Private Sub DrawTransitioningCenterCards(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal stage As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal isRtl As Boolean)
            ' The outgoing card slides against the step direction and fades out while the incoming
            ' card slides in from the other side and fades in, across 8 percent of the stage
            ' width. For example, with stage width 500, direction 1 and progress 0.25, the
            ' outgoing card is at -10 px with opacity 0.75 and the incoming card is at +30 px with
            ' opacity 0.25.
            Dim progress As Single = Motion.DRAVOLIOMotionSystem.ClampProgress(_motionProgress)
            Dim slideDistance As Single = stage.Width * 0.08F
            Dim previousOffsetX As Single = -CSng(_motionDirection) * slideDistance * progress
            Dim nextOffsetX As Single = CSng(_motionDirection) * slideDistance * (1.0F - progress)
            ' The outgoing card registers no hit, so during a transition only the incoming card
            ' can be clicked.
            DrawCenterCardAtIndex(canvas, ctx, stage, dpi, plan, accent, isRtl, _motionFromIndex, previousOffsetX, 1.0F - progress, False)
            DrawCenterCardAtIndex(canvas, ctx, stage, dpi, plan, accent, isRtl, _motionToIndex, nextOffsetX, progress, True)
        End Sub

        Private Sub DrawCenterCardAtIndex(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal stage As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal isRtl As Boolean, ByVal itemIndex As Integer, ByVal offsetX As Single, ByVal opacity As Single, ByVal addHit As Boolean)
            ' An index outside the list, such as -1, draws nothing.
            If itemIndex < 0 OrElse itemIndex >= _items.Count Then Return
            Dim progress As Single = Motion.DRAVOLIOMotionSystem.ClampProgress(opacity)
            ' Nearly invisible cards are skipped entirely, including their hit rectangle.
            If progress <= 0.001F Then Return
            Dim centerWidth As Single = ResolveCenterCardWidth(stage, dpi, plan)
            ' Height is the stage height minus 30 gap-scaled units, capped by the plan's maximum
            ' center height.
            Dim centerHeight As Single = Math.Min(stage.Height - 30.0F * dpi * plan.ResponsiveProfile.GapScale, plan.CenterCardMaxHeightPx)
            ' The card is centered on the stage and moved horizontally by the transition offset,
            ' then snapped to device pixels.
            Dim centerRect As New SkiaSharp.SKRect(stage.MidX - centerWidth / 2.0F + offsetX, stage.MidY - centerHeight / 2.0F, stage.MidX + centerWidth / 2.0F + offsetX, stage.MidY + centerHeight / 2.0F)
            centerRect = General.PixelSnap.SnapRect(centerRect, dpi)
            ' WithOpacity scales the accent's token alpha by the current progress, so the fill and
            ' the outline fade together with the text.
            Using fill As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Fill, .Color = WithOpacity(accent.WithAlpha(Values.ContentCarouselTokens.CenterCardAlpha), progress)}
                canvas.DrawRoundRect(centerRect, plan.CardRadiusPx, plan.CardRadiusPx, fill)
            End Using
            Using stroke As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.4F * dpi), .Color = WithOpacity(accent.WithAlpha(Values.ContentCarouselTokens.CardSelectedStrokeAlpha), progress)}
                canvas.DrawRoundRect(centerRect, plan.CardRadiusPx, plan.CardRadiusPx, stroke)
            End Using

            Dim item As CarouselItemState = _items(itemIndex)
            Dim contentRect As SkiaSharp.SKRect = Inset(centerRect, plan.CardPaddingPx)
            Dim align As Values.TypographyTextPrimitives.TextAlign = If(isRtl, Values.TypographyTextPrimitives.TextAlign.Right, Values.TypographyTextPrimitives.TextAlign.Left)
            ' Text bands are stacked from the top: a 34-unit title, a 24-unit subtitle starting 2
            ' units below it, and a detail band that fills from 8 units below the subtitle to the
            ' bottom of the padded card.
            Dim titleRect As New SkiaSharp.SKRect(contentRect.Left, contentRect.Top, contentRect.Right, contentRect.Top + 34.0F * dpi)
            Dim subtitleRect As New SkiaSharp.SKRect(contentRect.Left, titleRect.Bottom + 2.0F * dpi, contentRect.Right, titleRect.Bottom + 26.0F * dpi)
            Dim detailRect As New SkiaSharp.SKRect(contentRect.Left, subtitleRect.Bottom + 8.0F * dpi, contentRect.Right, contentRect.Bottom)
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title, WithOpacity(DRAVOLIOContentCarouselPolicy.ResolvePrimaryTextColor(ctx), progress), align)
            ' Subtitle and detail are drawn only when the plan shows them and the item's text is
            ' non-empty. The title is always drawn.
            If plan.ShowSubtitle AndAlso item.Subtitle.Length > 0 Then Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Subtitle, subtitleRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Label, WithOpacity(DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx), progress), align)
            If plan.ShowDetail AndAlso item.Detail.Length > 0 Then Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Detail, detailRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, WithOpacity(DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx).WithAlpha(Values.ContentCarouselTokens.DetailTextAlpha), progress), align)
            If addHit Then _hits.Add(New CarouselHit(CarouselHitKind.Item, itemIndex, centerRect))
        End Sub

        Private Sub DrawNavigationButtons(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal stage As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal isRtl As Boolean)
            ' A plan with no usable button size draws no buttons and adds no button hits.
            If plan Is Nothing OrElse plan.NavButtonSizePx <= 1.0F Then Return
            Dim size As Single = plan.NavButtonSizePx
            Dim y As Single = stage.MidY - size / 2.0F
            Dim leftRect As New SkiaSharp.SKRect(stage.Left + plan.NavButtonInsetPx, y, stage.Left + plan.NavButtonInsetPx + size, y + size)
            Dim rightRect As New SkiaSharp.SKRect(stage.Right - plan.NavButtonInsetPx - size, y, stage.Right - plan.NavButtonInsetPx, y + size)
            ' Under right-to-left the left button becomes Next and the right button Previous. The
            ' glyphs swap along with the roles.
            Dim leftKind As CarouselHitKind = If(isRtl, CarouselHitKind.NextButton, CarouselHitKind.PreviousButton)
            Dim rightKind As CarouselHitKind = If(isRtl, CarouselHitKind.PreviousButton, CarouselHitKind.NextButton)
            DrawNavButton(canvas, ctx, leftRect, dpi, plan, accent, leftKind, If(isRtl, "›", "‹"))
            DrawNavButton(canvas, ctx, rightRect, dpi, plan, accent, rightKind, If(isRtl, "‹", "›"))
        End Sub

        Private Sub DrawNavButton(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal rect As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal kind As CarouselHitKind, ByVal text As String)
            Dim alpha As Byte = Values.ContentCarouselTokens.NavButtonAlpha
            ' Pressed is checked after hover, so a pressed button shows the pressed alpha even
            ' while hovered.
            If _hoverKind = kind Then alpha = Values.ContentCarouselTokens.NavButtonHoverAlpha
            If _pressedKind = kind Then alpha = Values.ContentCarouselTokens.NavButtonPressedAlpha
            Using fill As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Fill, .Color = accent.WithAlpha(alpha)}
                canvas.DrawRoundRect(rect, plan.NavButtonRadiusPx, plan.NavButtonRadiusPx, fill)
            End Using
            Using stroke As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(64)}
                canvas.DrawRoundRect(rect, plan.NavButtonRadiusPx, plan.NavButtonRadiusPx, stroke)
            End Using
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, rect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOContentCarouselPolicy.ResolvePrimaryTextColor(ctx), Values.TypographyTextPrimitives.TextAlign.Center)
            ' Button hits carry index -1. OnMouseUp matches them by kind alone.
            _hits.Add(New CarouselHit(kind, -1, rect))
        End Sub

        Private Sub DrawFooter(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.JalriRexContext, ByVal content As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor, ByVal isRtl As Boolean)
            ' Nothing is drawn when the plan hides the footer or gives it no usable height.
            If plan Is Nothing OrElse Not plan.ShowFooter OrElse plan.FooterHeightPx <= 1.0F Then Return
            Dim footer As New SkiaSharp.SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            DrawIndicators(canvas, footer, dpi, plan, accent)
            If Not plan.ShowBoundaryText Then Return
            ' The boundary note takes 45 percent of the footer width, on the right for
            ' left-to-right and on the left for right-to-left.
            Dim footerTextRect As SkiaSharp.SKRect = If(isRtl, New SkiaSharp.SKRect(footer.Left, footer.Top, footer.Left + footer.Width * 0.45F, footer.Bottom), New SkiaSharp.SKRect(footer.Right - footer.Width * 0.45F, footer.Top, footer.Right, footer.Bottom))
            Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Visual content carousel only • app owns content and data", footerTextRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx), If(isRtl, Values.TypographyTextPrimitives.TextAlign.Left, Values.TypographyTextPrimitives.TextAlign.Right))
        End Sub

        Private Sub DrawIndicators(ByVal canvas As SkiaSharp.SKCanvas, ByVal footer As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan, ByVal accent As SkiaSharp.SKColor)
            ' Drawing needs at least one item and a plan.
            If _items.Count <= 0 OrElse plan Is Nothing Then Return
            ' Only the first MaxVisibleIndicators items get an indicator. Each indicator's hit
            ' index is its position in the item list.
            Dim visibleCount As Integer = Math.Min(_items.Count, plan.MaxVisibleIndicators)
            Dim totalWidth As Single = 0.0F
            ' The first pass adds up the row width so the row can be centered. For example, with 3
            ' indicators, size 8, selected width 20 and gap 6, the total is 20 + 8 + 8 + 2 × 6 =
            ' 48, and x starts 24 px left of the footer center.
            For i As Integer = 0 To visibleCount - 1
                totalWidth += If(i = _selectedIndex, plan.IndicatorSelectedWidthPx, plan.IndicatorSizePx)
                If i < visibleCount - 1 Then totalWidth += plan.IndicatorGapPx
            Next
            Dim x As Single = footer.MidX - totalWidth / 2.0F
            ' Every indicator shares the same height, and the selected one is wider rather than
            ' taller.
            Dim y As Single = footer.MidY - plan.IndicatorSizePx / 2.0F
            For i As Integer = 0 To visibleCount - 1
                Dim selected As Boolean = i = _selectedIndex
                Dim width As Single = If(selected, plan.IndicatorSelectedWidthPx, plan.IndicatorSizePx)
                Dim rect As New SkiaSharp.SKRect(x, y, x + width, y + plan.IndicatorSizePx)
                Using fill As New SkiaSharp.SKPaint() With {.IsAntialias = True, .Style = SkiaSharp.SKPaintStyle.Fill, .Color = accent.WithAlpha(If(selected, Values.ContentCarouselTokens.IndicatorSelectedAlpha, Values.ContentCarouselTokens.IndicatorAlpha))}
                    ' A corner radius of half the height gives round dots and a pill-shaped
                    ' selected indicator.
                    canvas.DrawRoundRect(rect, plan.IndicatorSizePx / 2.0F, plan.IndicatorSizePx / 2.0F, fill)
                End Using
                ' The hit rectangle is inflated by 5 gap-scaled units on each side so small dots
                ' are easier to click.
                _hits.Add(New CarouselHit(CarouselHitKind.Indicator, i, Inflate(rect, 5.0F * dpi * plan.ResponsiveProfile.GapScale)))
                x += width + plan.IndicatorGapPx
            Next
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal ctx As Theming.JalriRexContext, ByVal ptPx As SkiaSharp.SKPoint)
            ' A hover change triggers a repaint only when the hit kind or index actually differs
            ' from the stored hover.
            Dim hit As CarouselHit = HitTest(ptPx)
            Dim kind As CarouselHitKind = If(hit Is Nothing, CarouselHitKind.None, hit.Kind)
            Dim index As Integer = If(hit Is Nothing, -1, hit.Index)
            If kind = _hoverKind AndAlso index = _hoverIndex Then Return
            _hoverKind = kind
            _hoverIndex = index
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ByVal ctx As Theming.JalriRexContext, ByVal ptPx As SkiaSharp.SKPoint, ByVal button As Integer) As Boolean
            ' Only one button value is handled. Any other button returns False and leaves pressed
            ' state alone.
            If button <> &H100000 Then Return False
            Dim hit As CarouselHit = HitTest(ptPx)
            ' A press on empty stage area is still reported as handled, but records no pressed
            ' target.
            If hit Is Nothing Then Return _stageRect.Contains(ptPx.X, ptPx.Y)
            _pressedKind = hit.Kind
            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ByVal ctx As Theming.JalriRexContext, ByVal ptPx As SkiaSharp.SKPoint, ByVal button As Integer) As Boolean
            If button <> &H100000 Then Return False
            ' The pressed target is read and cleared first, so every release ends the press
            ' whatever it lands on.
            Dim pressedKind As CarouselHitKind = _pressedKind
            Dim pressedIndex As Integer = _pressedIndex
            _pressedKind = CarouselHitKind.None
            _pressedIndex = -1
            Dim hit As CarouselHit = HitTest(ptPx)
            ' An action fires only if the release lands on a hit of the same kind as the press.
            ' Items and indicators must also match the pressed index. Pressing one card and
            ' releasing on another does nothing.
            If hit IsNot Nothing AndAlso hit.Kind = pressedKind AndAlso (hit.Index = pressedIndex OrElse pressedKind = CarouselHitKind.PreviousButton OrElse pressedKind = CarouselHitKind.NextButton) Then
                Select Case pressedKind
                    Case CarouselHitKind.PreviousButton
                        MovePrevious()
                    Case CarouselHitKind.NextButton
                        MoveNext()
                    Case CarouselHitKind.Item, CarouselHitKind.Indicator
                        ' Clicking a side card or an indicator selects that index and animates
                        ' toward it in index order.
                        If hit.Index >= 0 Then SetSelectedIndex(hit.Index, True)
                End Select
                Return True
            End If
            ' A release that does not complete a click repaints to clear the pressed look and
            ' reports the event as unhandled.
            InvalidateVisual()
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ByVal ctx As Theming.JalriRexContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ByVal ctx As Theming.JalriRexContext)
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Losing host focus drops only the press. Hover is kept until the pointer moves or leaves.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ByVal ctx As Theming.JalriRexContext)
            _pressedKind = CarouselHitKind.None
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ByVal ctx As Theming.JalriRexContext, ByVal ptPx As SkiaSharp.SKPoint) As Boolean
            ' The wheel is claimed only when the control is visible, enabled and keyboard-focused,
            ' the pointer is over the last drawn stage, and there is more than one item.
            Return Visible AndAlso Enabled AndAlso HasKeyboardFocus AndAlso _stageRect.Contains(ptPx.X, ptPx.Y) AndAlso _items.Count > 1
        End Function

        Friend Overrides Function CanHandlePointerWheel(ByVal ctx As Theming.JalriRexContext, ByVal delta As Integer, ByVal ptPx As SkiaSharp.SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            ' Returns False at a non-looping end, so the control does not claim a wheel step it
            ' cannot act on.
            Return CanMoveByWheel(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ByVal ctx As Theming.JalriRexContext, ByVal delta As Integer, ByVal ptPx As SkiaSharp.SKPoint)
            If Not CanMoveByWheel(delta) Then Return
            ' A negative delta moves to the next item and a positive delta to the previous one.
            If delta < 0 Then
                MoveNext()
            ElseIf delta > 0 Then
                MovePrevious()
            End If
        End Sub

        Protected Overrides Function OnKeyDown(ByVal ctx As Theming.JalriRexContext, ByVal keyCode As System.Windows.Forms.Keys) As Boolean
            ' A disabled or empty carousel handles no keys.
            If Not Enabled OrElse _items.Count = 0 Then Return False
            Select Case keyCode
                Case System.Windows.Forms.Keys.Left
                    ' Left and Right follow the reading direction: in right-to-left mode Left
                    ' moves forward and Right moves back.
                    If DRAVOLIOContentCarouselPolicy.ResolveRightToLeft() Then MoveBy(1) Else MoveBy(-1)
                    Return True
                Case System.Windows.Forms.Keys.Right
                    If DRAVOLIOContentCarouselPolicy.ResolveRightToLeft() Then MoveBy(-1) Else MoveBy(1)
                    Return True
                Case System.Windows.Forms.Keys.Home
                    SetSelectedIndex(0, True)
                    Return True
                Case System.Windows.Forms.Keys.End
                    SetSelectedIndex(_items.Count - 1, True)
                    Return True
                Case System.Windows.Forms.Keys.PageUp
                    MoveBy(-1)
                    Return True
                ' Enter and Space advance like PageDown. Every listed key reports itself as
                ' handled even when the selection is already at an end and does not change.
                Case System.Windows.Forms.Keys.PageDown, System.Windows.Forms.Keys.Enter, System.Windows.Forms.Keys.Space
                    MoveBy(1)
                    Return True
            End Select
            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Architecture.DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return Architecture.DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        Private Sub MoveBy(ByVal delta As Integer)
            If _items.Count = 0 Then Return
            ' Empty lists are ignored. Otherwise MoveIndex finds the target, wrapping or stopping
            ' at the ends according to IsLooping, and the sign of delta becomes the slide
            ' direction.
            SetSelectedIndex(DRAVOLIOContentCarouselPolicy.MoveIndex(_selectedIndex, delta, _items.Count, _isLooping), True, Math.Sign(delta))
        End Sub

        Private Function CanMoveByWheel(ByVal delta As Integer) As Boolean
            ' At least two items and a non-zero delta are needed. Looping always allows a move.
            If _items.Count <= 1 OrElse delta = 0 Then Return False
            If _isLooping Then Return True

            Dim current As Integer = DRAVOLIOContentCarouselPolicy.ClampIndex(_selectedIndex, _items.Count)
            ' Without looping, a wheel-down (negative) step needs an item after the current one.
            ' For example, with 3 items and index 2 selected, it returns False.
            If delta < 0 Then Return current < (_items.Count - 1)
            If delta > 0 Then Return current > 0
            Return False
        End Function

        Private Sub SetSelectedIndex(ByVal index As Integer, ByVal shouldRaiseEvent As Boolean, Optional ByVal stepDirection As Integer = 0)
            ' The requested index is clamped to the item range before it is compared with the
            ' current one.
            Dim normalized As Integer = DRAVOLIOContentCarouselPolicy.ClampIndex(index, _items.Count)
            Dim oldIndex As Integer = _selectedIndex
            Dim changed As Boolean = _selectedIndex <> normalized
            ' The selection is stored before the animation starts, so the first frame already
            ' draws the new item as the incoming card.
            _selectedIndex = normalized
            If changed Then StartSelectionMotion(oldIndex, normalized, stepDirection)
            InvalidateVisual()
            ' Repeated selection of the same index repaints but raises no event and starts no
            ' animation.
            If changed AndAlso shouldRaiseEvent Then RaiseSelectedItemChangedSafe()
        End Sub

        Private Sub NormalizeSelection()
            Dim normalized As Integer = DRAVOLIOContentCarouselPolicy.ClampIndex(_selectedIndex, _items.Count)
            ' A transition is cancelled when clamping moves the selection, because its from and to
            ' indexes may no longer describe the cards on screen.
            If normalized <> _selectedIndex Then CancelSelectionMotion()
            _selectedIndex = normalized
        End Sub

        Private Function IsSelectionMotionActive() As Boolean
            ' The transition is drawn only while both indexes are valid for the current list and
            ' progress is still below 0.999.
            Return _motionFromIndex >= 0 AndAlso _motionFromIndex < _items.Count AndAlso _motionToIndex >= 0 AndAlso _motionToIndex < _items.Count AndAlso _motionProgress < 0.999F
        End Function

        Private Sub StartSelectionMotion(ByVal oldIndex As Integer, ByVal newIndex As Integer, ByVal stepDirection As Integer)
            ' Any running transition is stopped first, so at most one runner exists at a time.
            CancelSelectionMotion()
            ' Invalid or identical indexes, such as a change from the -1 of an empty carousel,
            ' skip the animation and show the new card at once.
            If oldIndex < 0 OrElse oldIndex >= _items.Count OrElse newIndex < 0 OrElse newIndex >= _items.Count OrElse oldIndex = newIndex Then
                _motionProgress = 1.0F
                Return
            End If
            _motionFromIndex = oldIndex
            _motionToIndex = newIndex
            _motionProgress = 0.0F
            _motionDirection = ResolveMotionDirection(oldIndex, newIndex, stepDirection)
            Dim plan As Motion.DRAVOLIOMotionTransitionPlan = Motion.DRAVOLIOMotionSystem.CreateTransitionPlan(Motion.DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
            ' The runner calls back to request repaints, to apply each frame's value to
            ' _motionProgress, and to clear the transition when it completes.
            _selectionMotionRunner = Motion.DRAVOLIOMotionSystem.CreateTimelineRunner(Me, NameOf(DRAVOLIOContentCarousel) & ".SelectionMove", plan, AddressOf RequestSelectionMotionFrame, AddressOf ApplySelectionMotionFrame, AddressOf CompleteSelectionMotionFrame)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub CancelSelectionMotion()
            ' Disposing the runner stops its callbacks. The index and progress fields are then
            ' reset so no transition is drawn.
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If
            _motionFromIndex = -1
            _motionToIndex = -1
            _motionProgress = 1.0F
        End Sub

        ''' <summary>
        ''' A previous or next step slides in its stepping direction, so a looping wrap from last
        ''' to first slides forward (1) and from first to last slides back (-1). Every other move
        ''' (first, last, a click or SelectItem) uses plain index order.
        ''' </summary>
        Private Function ResolveMotionDirection(ByVal oldIndex As Integer, ByVal newIndex As Integer, ByVal stepDirection As Integer) As Integer
            If stepDirection <> 0 Then Return stepDirection
            Return If(newIndex >= oldIndex, 1, -1)
        End Function

        ''' <summary>
        ''' Frame requests only repaint. Progress is changed in ApplySelectionMotionFrame.
        ''' </summary>
        Private Sub RequestSelectionMotionFrame()
            InvalidateVisual()
        End Sub

        Private Sub ApplySelectionMotionFrame(ByVal frame As Motion.DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' Frame values are clamped to the 0–1 range that the draw code expects.
            _motionProgress = Motion.DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Completion resets the transition state and drops the runner reference so a later move
        ''' starts a new one.
        ''' </summary>
        Private Sub CompleteSelectionMotionFrame(ByVal frame As Motion.DRAVOLIOMotionFrame)
            _motionProgress = 1.0F
            _motionFromIndex = -1
            _motionToIndex = -1
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Function FindItemIndex(ByVal itemKey As String) As Integer
            ' The lookup key is null-safe and trimmed, and blank keys never match. Stored keys are
            ' compared as they were stored, ignoring case.
            Dim key As String = (If(itemKey, String.Empty)).Trim()
            If key.Length = 0 Then Return -1
            For i As Integer = 0 To _items.Count - 1
                If String.Equals(_items(i).Key, key, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Private Overloads Function HitTest(ByVal pt As SkiaSharp.SKPoint) As CarouselHit
            ' Searches from the last added hit back to the first, so the rectangle drawn on top
            ' wins. A nav button over the center card takes the click.
            For i As Integer = _hits.Count - 1 To 0 Step -1
                If _hits(i).Rect.Contains(pt.X, pt.Y) Then Return _hits(i)
            Next
            Return Nothing
        End Function

        Private Sub ResetPointerState()
            ' Returns without repainting when there is no hover or press to clear.
            If _hoverKind = CarouselHitKind.None AndAlso _hoverIndex < 0 AndAlso _pressedKind = CarouselHitKind.None AndAlso _pressedIndex < 0 Then Return
            _hoverKind = CarouselHitKind.None
            _hoverIndex = -1
            _pressedKind = CarouselHitKind.None
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Shrinks every side by the same amount. A large inset can produce an inverted rectangle,
        ''' and callers check width and height where it matters.
        ''' </summary>
        Private Shared Function Inset(ByVal rect As SkiaSharp.SKRect, ByVal insetPx As Single) As SkiaSharp.SKRect
            Return New SkiaSharp.SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        Private Shared Function ResolveSideCardWidth(ByVal stage As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan) As Single
            If stage.Width <= 1.0F OrElse plan Is Nothing Then Return 0.0F
            ' Width is 19 percent of the stage, kept between 76 and 164 units scaled by DPI and
            ' content scale. For example, at DPI 1 and scale 1, a 600 px stage gives 114 px and a
            ' 300 px stage gives 76 px.
            Dim preferredWidth As Single = 164.0F * dpi * plan.ResponsiveProfile.ContentScale
            Dim minimumWidth As Single = 76.0F * dpi * plan.ResponsiveProfile.ContentScale
            Dim availableWidth As Single = stage.Width * 0.19F
            Return Math.Max(minimumWidth, Math.Min(preferredWidth, availableWidth))
        End Function

        Private Shared Function ResolveCenterCardWidth(ByVal stage As SkiaSharp.SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOContentCarouselLayoutPlan) As Single
            If stage.Width <= 1.0F OrElse plan Is Nothing Then Return 0.0F
            ' Without side cards, the center card fills the stage minus 32 gap-scaled units, but
            ' it is never narrower than the smaller of the plan minimum and 88 percent of the
            ' stage.
            If Not plan.ShowSideCards Then
                Return Math.Max(Math.Min(plan.CenterCardMinWidthPx, stage.Width * 0.88F), stage.Width - 32.0F * dpi * plan.ResponsiveProfile.GapScale)
            End If

            ' With side cards, space for both side cards plus a 46-unit gap next to each is
            ' reserved first. For example, at DPI 1 on an 800 px stage with a 152 px side width,
            ' that reserves 396 px and leaves 404 px. 404 px beats the requested 46 percent (368
            ' px) and is used unless the plan maximum is smaller.
            Dim sideReservedWidth As Single = (ResolveSideCardWidth(stage, dpi, plan) + 46.0F * dpi * plan.ResponsiveProfile.GapScale) * 2.0F
            Dim availableCenterWidth As Single = stage.Width - sideReservedWidth
            Dim requestedCenterWidth As Single = stage.Width * 0.46F
            Dim responsiveCenterWidth As Single = Math.Min(plan.CenterCardMaxWidthPx, Math.Max(availableCenterWidth, requestedCenterWidth))
            ' The result is capped at the stage width minus 32 gap-scaled units and floored at the
            ' smaller of the plan minimum and 72 percent of the stage.
            Return Math.Max(Math.Min(plan.CenterCardMinWidthPx, stage.Width * 0.72F), Math.Min(responsiveCenterWidth, stage.Width - 32.0F * dpi * plan.ResponsiveProfile.GapScale))
        End Function

        ''' <summary>
        ''' Grows every side by the same amount. It is used to enlarge indicator hit areas.
        ''' </summary>
        Private Shared Function Inflate(ByVal rect As SkiaSharp.SKRect, ByVal amountPx As Single) As SkiaSharp.SKRect
            Return New SkiaSharp.SKRect(rect.Left - amountPx, rect.Top - amountPx, rect.Right + amountPx, rect.Bottom + amountPx)
        End Function

        Private Shared Function WithOpacity(ByVal color As SkiaSharp.SKColor, ByVal opacity As Single) As SkiaSharp.SKColor
            ' Opacity is clamped to 0–1 and multiplies the color's existing alpha. For example,
            ' alpha 200 at opacity 0.5 becomes 100.
            Dim progress As Single = Math.Max(0.0F, Math.Min(1.0F, opacity))
            Dim alpha As Integer = CInt(CDbl(color.Alpha) * CDbl(progress))
            If alpha < 0 Then alpha = 0
            If alpha > 255 Then alpha = 255
            Return color.WithAlpha(CByte(alpha))
        End Function

        Private Sub RaiseContentCarouselChangedSafe()
            Try
                ' Exceptions thrown by handlers are passed to the silencer, so they do not
                ' propagate to the method that raised the event.
                RaiseEvent ContentCarouselChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOContentCarousel) & ".ContentCarouselChanged", NameOf(RaiseContentCarouselChangedSafe))
            End Try
        End Sub

        Private Sub RaiseSelectedItemChangedSafe()
            Try
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOContentCarousel) & ".SelectedItemChanged", NameOf(RaiseSelectedItemChangedSafe))
            End Try
        End Sub

        ''' <summary>
        ''' On detach the animation is stopped and hover and press are cleared, so no runner keeps
        ''' repainting a control that is no longer attached.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            CancelSelectionMotion()
            ResetPointerState()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Each cleanup step has its own handler, so the painter is still disposed if
                ' cancelling the animation throws.
                Try
                    CancelSelectionMotion()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, NameOf(DRAVOLIOContentCarousel) & ".Dispose.CancelSelectionMotion", NameOf(Dispose))
                End Try
                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, NameOf(DRAVOLIOContentCarousel) & ".Dispose.Primitives", NameOf(Dispose))
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        Friend Function CreateContentCarouselReadinessManifest() As DRAVOLIOContentCarouselReadinessManifest
            ' Returns the default manifest and reads no state from this instance.
            Return DRAVOLIOContentCarouselReadinessManifest.CreateDefault()
        End Function
    End Class
End Namespace
