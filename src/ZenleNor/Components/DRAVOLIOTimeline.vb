' Draws an application-supplied, ordered list of timeline items on a Skia canvas and lets the user
' select items with the pointer or the keyboard. Items live in a private list of immutable
' entries. Each mutation normalizes the selection, requests a layout refresh, raises change events
' through wrappers that swallow handler exceptions, and invalidates the visual. Measurement
' derives height from the header and the item count. Render paints the surface, header, rail and
' rows and records each drawn row's rectangle. Pointer handlers hit-test against those recorded
' rectangles, so input follows the most recent paint, and selection changes show up on the next
' paint.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOTimeline
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        '=========================================================
        ' DRAVOLIOTimeline
        '---------------------------------------------------------
        ' PURPOSE:
        '   Application-owned operational timeline for ordered
        '   activities, audit history, workflow progress, and setup
        '   flows.
        '
        ' IMPORTANT:
        '   - It does not own persistence, schedules, workflow
        '     engines, or application activities.
        '   - Items are opaque, caller-provided data records.
        '   - A timeline item can represent any meaningful sequence
        '     item: work order activity, inspection step, audit event,
        '     status transition, batch phase, setup step, etc.
        '
        ' RENDERING:
        '   - Draws directly on SKCanvas.
        '   - Uses DPI-aware sizing and pixel snapping.
        '   - Highlights the active row with a subtle wide background.
        '
        ' INPUT:
        '   - Input hit-testing is geometry based.
        '=========================================================

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTimeline))

        ''' <summary>
        ''' Immutable record of one item. Every text field is normalized once at construction, so
        ''' getters and drawing never receive Nothing, and a title the policy rejects becomes
        ''' "Timeline item".
        ''' </summary>
        Private NotInheritable Class TimelineEntry
            Friend Sub New(title As String,
                           detail As String,
                           timestampText As String,
                           state As DRAVOLIOTimelineItemState)
                _Title = NormalizeText(title, "Timeline item")
                _Detail = NormalizeText(detail, String.Empty)
                _TimestampText = NormalizeText(timestampText, String.Empty)
                ' The state goes through the policy before it is stored, so GetItemState returns
                ' the normalized value rather than the raw argument.
                _State = DRAVOLIOTimelineVisualPolicy.NormalizeState(state)
            End Sub

            Friend ReadOnly Property Title As String
            Friend ReadOnly Property Detail As String
            Friend ReadOnly Property TimestampText As String
            Friend ReadOnly Property State As DRAVOLIOTimelineItemState
        End Class

        ''' <summary>
        ''' Entries are kept in insertion order. The list index is the identity used by selection,
        ''' hover, press and the getters, so a removal shifts every later index down by one.
        ''' </summary>
        Private ReadOnly _items As New List(Of TimelineEntry)()
        ''' <summary>
        ''' Pixel rectangles of the rows drawn by the latest DrawItems, indexed like _items. The
        ''' list can be shorter than _items when rows were clipped, holds one placeholder when the
        ''' timeline is empty, and is not cleared by RemoveItemAt.
        ''' </summary>
        Private ReadOnly _hitRects As New List(Of SKRect)()

        Private _title As String = "Timeline"
        Private _description As String =
            "Application-owned activity shown through a ZenleNor visual timeline surface."
        Private _compact As Boolean
        ''' <summary>
        ''' A value of -1 means nothing is selected. Otherwise the setter keeps the value normalized
        ''' against the current count, except that AddItem writes 0 directly.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoveredIndex As Integer = -1
        ''' <summary>
        ''' Row under the last left-button press. A click counts only when the release lands on this
        ''' same row.
        ''' </summary>
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Local dispose guard, so the base Dispose runs once even if Dispose is called repeatedly.
        ''' </summary>
        Private _disposedLocal As Boolean

        '=========================================================
        ' Factory / Events
        '=========================================================
        Public Shared Function Create(Optional title As String = Nothing,
                                      Optional description As String = Nothing) As DRAVOLIOTimeline
            ' The object initializer writes the backing fields directly and bypasses the setters,
            ' so construction causes no layout refresh, invalidation or events. Here a Nothing
            ' description gets the default sentence, whereas the Description setter falls back to
            ' an empty string.
            Return New DRAVOLIOTimeline() With {
                ._title = NormalizeText(title, "Timeline"),
                ._description = NormalizeText(description,
                                              "Application-owned activity shown through a ZenleNor visual timeline surface.")
            }
        End Function
        ''' <summary>
        ''' All three events carry EventArgs.Empty, so handlers must read SelectedIndex and the item
        ''' getters to learn what changed.
        ''' </summary>
        Public Event ItemsChanged As EventHandler
        Public Event SelectedIndexChanged As EventHandler
        Public Event ItemClicked As EventHandler

        '=========================================================
        ' Public API — Properties
        '=========================================================
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' The comparison is ordinal and made on the normalized value. Assigning the same
                ' text, or text that normalizes to the current title, is therefore a no-op with no
                ' refresh.
                Dim normalized As String = NormalizeText(value, "Timeline")
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                ' The empty fallback means Nothing or rejected text removes the description line.
                ' It also drops the 25 DIP description band from the measured height.
                Dim normalized As String = NormalizeText(value, String.Empty)
                If String.Equals(_description, normalized, StringComparison.Ordinal) Then Return
                _description = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.Description")
                InvalidateVisual()
            End Set
        End Property

        Public Property Compact As Boolean
            Get
                Return _compact
            End Get
            Set(value As Boolean)
                If _compact = value Then Return
                _compact = value
                ' Compact changes the row height through the policy and hides detail lines. That
                ' is why it requests a size-affecting refresh and not just a repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.Compact")
                InvalidateVisual()
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                ' The value is normalized against the current count first. SelectedIndexChanged
                ' fires only when the normalized result differs from the stored index.
                Dim normalized As Integer = NormalizeSelection(value)
                If _selectedIndex = normalized Then Return
                _selectedIndex = normalized
                RaiseSelectedIndexChangedSafe()
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        '=========================================================
        ' Public API — Methods
        '=========================================================
        Public Function AddItem(title As String,
                                Optional detail As String = "",
                                Optional timestampText As String = "",
                                Optional state As DRAVOLIOTimelineItemState = DRAVOLIOTimelineItemState.Normal) As DRAVOLIOTimeline
            ' When the policy-normalized cap is reached the item is silently dropped: nothing is
            ' added, and no event or refresh occurs.
            If _items.Count >= DRAVOLIOTimelineVisualPolicy.NormalizeMaxItems(120) Then Return Me
            _items.Add(New TimelineEntry(title, detail, timestampText, state))
            ' The first item added to an empty, unselected timeline becomes selected. This writes
            ' the field directly, so only ItemsChanged fires and SelectedIndexChanged does not.
            If _selectedIndex < 0 AndAlso _items.Count = 1 Then _selectedIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.AddItem")
            RaiseItemsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOTimeline
            ' Clearing an already empty timeline raises no events.
            If _items.Count = 0 Then Return Me
            _items.Clear()
            ' Hit rectangles and transient indices are reset so that rectangles from the last
            ' paint cannot match a point before the next render.
            _hitRects.Clear()
            _hoveredIndex = -1
            _pressedIndex = -1
            ' When the selection is dropped, SelectedIndexChanged is raised before ItemsChanged.
            If _selectedIndex <> -1 Then
                _selectedIndex = -1
                RaiseSelectedIndexChangedSafe()
            End If
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.ClearItems")
            RaiseItemsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function RemoveItemAt(index As Integer) As DRAVOLIOTimeline
            ' An out-of-range index is ignored without events or refresh.
            If index < 0 OrElse index >= _items.Count Then Return Me
            _items.RemoveAt(index)
            ' Hover and press are reset because every index after the removed item has shifted.
            _hoveredIndex = -1
            _pressedIndex = -1
            ' This is computed after the removal, so it reflects normalization against the reduced
            ' count.
            Dim oldSelection As Integer = NormalizeSelection(_selectedIndex)
            ' Removing the selected item selects the item that now sits at the same index, or the
            ' new last item. For example, with 5 items and 4 selected, removing 4 leaves 4 items
            ' and selects Min(4, 3) = 3. Removing the only item yields -1.
            If _selectedIndex = index Then
                _selectedIndex = Math.Min(index, _items.Count - 1)
                If _items.Count = 0 Then _selectedIndex = -1
                RaiseSelectedIndexChangedSafe()
            ElseIf index < _selectedIndex Then
                _selectedIndex -= 1
                RaiseSelectedIndexChangedSafe()
            ElseIf _selectedIndex <> oldSelection Then
                _selectedIndex = oldSelection
                RaiseSelectedIndexChangedSafe()
            End If
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTimeline.RemoveItemAt")
            RaiseItemsChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function GetItemTitle(index As Integer) As String
            ' Out-of-range reads return an empty string, or Normal for the state getter, instead
            ' of throwing.
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            Return _items(index).Title
        End Function

        Public Function GetItemDetail(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            Return _items(index).Detail
        End Function

        Public Function GetItemTimestampText(index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            Return _items(index).TimestampText
        End Function

        Public Function GetItemState(index As Integer) As DRAVOLIOTimelineItemState
            If index < 0 OrElse index >= _items.Count Then Return DRAVOLIOTimelineItemState.Normal
            Return _items(index).State
        End Function

        ''' <summary>
        ''' The fluent With methods go through the property setters, so normalization, events and
        ''' layout refresh apply exactly as they do for direct assignment.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOTimeline
            Title = value
            Return Me
        End Function

        Public Function WithDescription(value As String) As DRAVOLIOTimeline
            Description = value
            Return Me
        End Function

        Public Function WithCompact(Optional value As Boolean = True) As DRAVOLIOTimeline
            Compact = value
            Return Me
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOTimeline
            SelectedIndex = index
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTimeline
            ' The size intent stored by the base class is read by both measurement and the render
            ' layout plan.
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        '=========================================================
        ' Layout participation
        '=========================================================
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' The preferred and minimum queries each run a full measurement and take one field of
            ' the result.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                             intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' EnsureContext supplies a usable context even when the caller passes none.
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredHeight As Single = CalculateDesiredHeightDip()
            ' Desired width is a fixed token and does not depend on text length; only the height
            ' is driven by content.
            Dim desired As New SKSize(TimelineTokens.PreferredWidthDip, desiredHeight)
            Dim minimum As New SKSize(TimelineTokens.MinWidthDip, TimelineTokens.MinHeightDip)
            Dim padding As New DRAVOLIOLayoutInset(TimelineTokens.PaddingHorizontalDip, TimelineTokens.PaddingVerticalDip, TimelineTokens.PaddingHorizontalDip, TimelineTokens.PaddingVerticalDip)
            ' The resolver combines desired, minimum and maximum sizes with the caller's intent.
            ' Maximum height is unbounded so the control can grow to fit every row, and the
            ' padding inset is the same on opposite sides.
            Return DRAVOLIOSizeResolver.FromMeasured(desired,
                                                minimum,
                                                New SKSize(TimelineTokens.MaxWidthDip, Single.PositiveInfinity),
                                                intent,
                                                safeContext,
                                                canGrowWidth:=True,
                                                canGrowHeight:=True,
                                                contentInset:=padding)
        End Function

        Private Function CalculateDesiredHeightDip() As Single
            ' Height is summed in DIPs: 32 base, 24 title, 25 if there is a description, 14 below
            ' the header, then rows and gaps. For example, with a description, 3 items, row height
            ' h and gap g, the result is 95 + 3h + 2g. An empty timeline still counts one row for
            ' the placeholder.
            Dim height As Single = 32.0F
            height += 24.0F
            If _description.Length > 0 Then height += 25.0F
            height += 14.0F
            Dim count As Integer = Math.Max(1, _items.Count)
            height += count * ResolveRowHeightDip()
            height += Math.Max(0, count - 1) * TimelineTokens.RowGapDip
            ' The sum never falls below the minimum height token.
            Return Math.Max(TimelineTokens.MinHeightDip, height)
        End Function

        Private Function ResolveRowHeightDip() As Single
            Return DRAVOLIOTimelineVisualPolicy.ResolveRowHeightDip(_compact)
        End Function

        ''' <summary>
        ''' A missing layout context becomes the default size context instead of failing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        '=========================================================
        ' Render
        '=========================================================
        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As JalriRexContext,
                                       pixelBounds As SKRect)
            ' Degenerate bounds or a missing canvas or context skip painting entirely.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            ' The shared type contract is asserted on every paint, before anything is drawn.
            _contract.AssertConsumable()

            ' The snapped device DPI only aligns the outer bounds. Every DIP-to-pixel conversion
            ' below uses the layout plan's MetricDpi.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            Dim layoutPlan As DRAVOLIOTimelineLayoutPlan =
                DRAVOLIOTimelineLayoutPlan.Create(ctx, bounds, SizeIntent)
            Dim metricDpi As Single = layoutPlan.MetricDpi
            Dim radius As Single = PixelSnap.SafeRadius(TimelineTokens.SurfaceRadiusDip * metricDpi)

            ' The surface is painted before the content-size check, so a very tight control still
            ' shows its background and border.
            DrawSurface(canvas, ctx, bounds, radius, metricDpi)

            Dim content As SKRect = layoutPlan.ContentRectPx
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return
            ' DrawHeader returns the y coordinate where the item list begins.
            Dim y As Single = DrawHeader(canvas, ctx, content, metricDpi)
            Dim itemsBounds As New SKRect(content.Left, y, content.Right, content.Bottom)
            ' Text direction is resolved on every paint and passed down, so the rail, text and
            ' alignment mirror together.
            DrawItems(canvas, ctx, itemsBounds, metricDpi, ResolveRightToLeft())
        End Sub

        Private Sub DrawSurface(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, radius As Single, dpi As Single)
            ' The fill and then the stroke are drawn over the same rounded rectangle, so the
            ' border sits on top of the fill.
            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(TimelineTokens.SurfaceAlpha)
            }
                canvas.DrawRoundRect(bounds, radius, radius, fill)
            End Using
            Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = ResolveAccentColor(ctx).WithAlpha(TimelineTokens.BorderAlpha)
            }
                canvas.DrawRoundRect(bounds, radius, radius, stroke)
            End Using
        End Sub

        Private Function DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single) As Single
            ' The title gets a 26 DIP band at the top of the content area, and the description
            ' band follows it after HeaderGapDip.
            Dim titleRect As New SKRect(content.Left, content.Top, content.Right, content.Top + 26.0F * dpi)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                                      ResolvePrimaryTextColor(ctx).WithAlpha(TimelineTokens.TextAlpha))
            Dim y As Single = titleRect.Bottom
            If _description.Length > 0 Then
                y += TimelineTokens.HeaderGapDip * dpi
                Dim descRect As New SKRect(content.Left, y, content.Right, y + 20.0F * dpi)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _description, descRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                                          ResolveMutedTextColor(ctx).WithAlpha(TimelineTokens.MutedTextAlpha))
                y = descRect.Bottom
            End If
            ' The returned offset already includes the gap below the header.
            Return y + TimelineTokens.HeaderBottomGapDip * dpi
        End Function

        Private Sub DrawItems(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              itemsBounds As SKRect,
                              dpi As Single,
                              isRtl As Boolean)
            ' The list is rebuilt on every paint, so hit-testing only ever reflects rows drawn in
            ' this pass.
            _hitRects.Clear()
            Dim rowHeight As Single = ResolveRowHeightDip() * dpi
            Dim y As Single = itemsBounds.Top

            If _items.Count = 0 Then
                ' An empty timeline draws one placeholder row clipped to the items area. Its
                ' rectangle is recorded, but HitTest returns -1 whenever there are no items, so
                ' the placeholder never reports a hit.
                Dim emptyRect As New SKRect(itemsBounds.Left, y, itemsBounds.Right, Math.Min(itemsBounds.Bottom, y + rowHeight))
                _hitRects.Add(emptyRect)
                DrawEmptyRow(canvas, ctx, emptyRect, dpi)
                Return
            End If

            ' The rail sits RailOffsetDip in from the leading edge: the left edge normally, the
            ' right edge in right-to-left layout.
            Dim railX As Single = If(isRtl,
                                     itemsBounds.Right - TimelineTokens.RailOffsetDip * dpi,
                                     itemsBounds.Left + TimelineTokens.RailOffsetDip * dpi)
            ' The rail runs from the centre of the first row to the centre of the last. For
            ' example, with 3 rows of 40 px and an 8 px gap, the top is y + 20 and the bottom is
            ' top + 2 × 48 = top + 96.
            Dim railTop As Single = y + rowHeight * 0.5F
            Dim railBottom As Single = railTop + Math.Max(0, _items.Count - 1) * (rowHeight + TimelineTokens.RowGapDip * dpi)
            ' The rail end is clamped so it never runs past the centre of a row that ends exactly
            ' at the bottom edge. The rail is drawn before the rows so row fills and markers paint
            ' over it.
            DrawRail(canvas, ctx, railX, railTop, Math.Min(railBottom, itemsBounds.Bottom - rowHeight * 0.5F), dpi)

            For i As Integer = 0 To _items.Count - 1
                ' The loop stops at the first row that would overflow, with 0.5 px tolerance for
                ' float rounding. Later items are neither drawn nor hit-testable until there is
                ' more room.
                If y + rowHeight > itemsBounds.Bottom + 0.5F Then Exit For
                Dim rowRect As New SKRect(itemsBounds.Left, y, itemsBounds.Right, y + rowHeight)
                _hitRects.Add(rowRect)
                DrawTimelineItem(canvas, ctx, rowRect, railX, _items(i), i, dpi, isRtl)
                ' CalculateDesiredHeightDip adds the same RowGapDip, so the measured height fits
                ' all rows.
                y = rowRect.Bottom + TimelineTokens.RowGapDip * dpi
            Next
        End Sub

        Private Sub DrawRail(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             railX As Single,
                             topY As Single,
                             bottomY As Single,
                             dpi As Single)
            If bottomY <= topY Then Return
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, TimelineTokens.RailWidthDip * dpi),
                .StrokeCap = SKStrokeCap.Round,
                .Color = ResolveAccentColor(ctx).WithAlpha(TimelineTokens.RailAlpha)
            }
                canvas.DrawLine(railX, topY, railX, bottomY, p)
            End Using
        End Sub

        Private Sub DrawTimelineItem(canvas As SKCanvas,
                                     ctx As JalriRexContext,
                                     rowRect As SKRect,
                                     railX As Single,
                                     entry As TimelineEntry,
                                     index As Integer,
                                     dpi As Single,
                                     isRtl As Boolean)
            ' Drawing uses the pixel-snapped rectangle, while the stored hit rectangle stays
            ' unsnapped.
            Dim r As SKRect = PixelSnap.SnapRect(rowRect, dpi)
            Dim selected As Boolean = index = _selectedIndex
            Dim hovered As Boolean = index = _hoveredIndex
            ' Selection takes precedence over hover, and hover over the normal fill alpha.
            Dim baseAlpha As Byte = If(selected, TimelineTokens.RowSelectedAlpha, If(hovered, TimelineTokens.RowHoverAlpha, TimelineTokens.RowFillAlpha))
            Dim radius As Single = PixelSnap.SafeRadius(TimelineTokens.RowRadiusDip * dpi)

            Using bg As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(baseAlpha)
            }
                canvas.DrawRoundRect(r, radius, radius, bg)
            End Using

            ' The marker is centred on the rail at the row's vertical middle and drawn after the
            ' row fill, so it stays visible above it.
            Dim markerCenter As New SKPoint(railX, r.MidY)
            DrawMarker(canvas, ctx, markerCenter, entry.State, selected, dpi)

            Dim textLeft As Single
            Dim textRight As Single
            ' Right-to-left layout mirrors the text area. Text runs from the row's left padding up
            ' to a gap before the rail, rather than from after the rail to the right padding.
            If isRtl Then
                textLeft = r.Left + TimelineTokens.RowPaddingHorizontalDip * dpi
                textRight = railX - TimelineTokens.ContentGapDip * dpi
            Else
                textLeft = railX + TimelineTokens.ContentGapDip * dpi
                textRight = r.Right - TimelineTokens.RowPaddingHorizontalDip * dpi
            End If
            ' If there is less than about 4 DIP of text room, text is skipped; the background and
            ' marker are already drawn.
            If textRight <= textLeft + 4.0F * dpi Then Return

            Dim contentRect As New SKRect(textLeft, r.Top + TimelineTokens.RowPaddingVerticalDip * dpi, textRight, r.Bottom - TimelineTokens.RowPaddingVerticalDip * dpi)
            ' Timestamp width is the token width capped at 34% of the content width. For example,
            ' with 300 px of content and a 120 DIP token at scale 1, the width is Min(120, 102) =
            ' 102. Without a timestamp the width is 0 and the title takes the full width less the
            ' 8 DIP gap.
            Dim timestampWidth As Single = If(entry.TimestampText.Length > 0,
                                              Math.Min(TimelineTokens.TimestampWidthDip * dpi, contentRect.Width * 0.34F),
                                              0.0F)
            Dim titleRect As SKRect
            Dim timestampRect As SKRect

            ' Right-to-left puts the timestamp on the left and the title on the right, with the
            ' same 8 DIP separation.
            If isRtl Then
                timestampRect = New SKRect(contentRect.Left, contentRect.Top, contentRect.Left + timestampWidth, contentRect.Top + 19.0F * dpi)
                titleRect = New SKRect(contentRect.Left + timestampWidth + 8.0F * dpi, contentRect.Top, contentRect.Right, contentRect.Top + 22.0F * dpi)
            Else
                titleRect = New SKRect(contentRect.Left, contentRect.Top, contentRect.Right - timestampWidth - 8.0F * dpi, contentRect.Top + 22.0F * dpi)
                timestampRect = New SKRect(contentRect.Right - timestampWidth, contentRect.Top, contentRect.Right, contentRect.Top + 19.0F * dpi)
            End If

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, entry.Title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.BodyStrong, ResolveItemTextColor(ctx, entry.State), If(isRtl, ZenleNor.Values.TypographyTextPrimitives.TextAlign.Right, ZenleNor.Values.TypographyTextPrimitives.TextAlign.Left))

            ' The timestamp is skipped when its width has collapsed to 1 px or less.
            If entry.TimestampText.Length > 0 AndAlso timestampWidth > 1.0F Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, entry.TimestampText, timestampRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Caption2,
                                          ResolveMutedTextColor(ctx).WithAlpha(TimelineTokens.MutedTextAlpha), If(isRtl, ZenleNor.Values.TypographyTextPrimitives.TextAlign.Left, ZenleNor.Values.TypographyTextPrimitives.TextAlign.Right))
            End If

            ' Detail text appears only in non-compact mode. It starts 2 DIP below the title band
            ' and fills down to the content bottom, and disabled items use the disabled alpha.
            If entry.Detail.Length > 0 AndAlso Not _compact Then
                Dim detailRect As New SKRect(contentRect.Left, titleRect.Bottom + 2.0F * dpi, contentRect.Right, contentRect.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, entry.Detail, detailRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                                          ResolveMutedTextColor(ctx).WithAlpha(If(entry.State = DRAVOLIOTimelineItemState.Disabled, TimelineTokens.DisabledTextAlpha, TimelineTokens.MutedTextAlpha)), If(isRtl, ZenleNor.Values.TypographyTextPrimitives.TextAlign.Right, ZenleNor.Values.TypographyTextPrimitives.TextAlign.Left))
            End If
        End Sub

        Private Sub DrawMarker(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               center As SKPoint,
                               state As DRAVOLIOTimelineItemState,
                               selected As Boolean,
                               dpi As Single)
            ' Current or selected items get the larger marker size. The pixel radius is never
            ' below 3 px.
            Dim size As Single = If(state = DRAVOLIOTimelineItemState.Current OrElse selected, TimelineTokens.CurrentMarkerSizeDip, TimelineTokens.MarkerSizeDip)
            Dim radius As Single = Math.Max(3.0F, size * dpi * 0.5F)
            Dim color As SKColor = ResolveStateColor(ctx, state)
            ' The active ring is drawn before the filled marker, so the marker covers the ring's
            ' inner area.
            If DRAVOLIOTimelineVisualPolicy.ShouldDrawActiveMarkerRing(state, selected) Then
                DrawActiveMarkerRing(canvas, ctx, center, color, size, dpi)
            End If

            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color.WithAlpha(TimelineTokens.MarkerFillAlpha)}
                canvas.DrawCircle(center, radius, fill)
            End Using
            ' A surface-coloured stroke outlines the marker so it stands out against the rail
            ' passing through it.
            Using ring As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, TimelineTokens.MarkerStrokeDip * dpi), .Color = ResolveSurfaceColor(ctx).WithAlpha(TimelineTokens.MarkerStrokeAlpha)}
                canvas.DrawCircle(center, radius, ring)
            End Using
        End Sub

        Private Sub DrawActiveMarkerRing(canvas As SKCanvas,
                                         ctx As JalriRexContext,
                                         center As SKPoint,
                                         markerColor As SKColor,
                                         markerSizeDip As Single,
                                         dpi As Single)
            ' The ring size comes from the policy based on the marker size, and the ring radius is
            ' never below 5 px.
            Dim ringSizeDip As Single = DRAVOLIOTimelineVisualPolicy.ResolveActiveMarkerRingSizeDip(markerSizeDip)
            Dim radius As Single = Math.Max(5.0F, ringSizeDip * dpi * 0.5F)
            Dim strokeWidth As Single = Math.Max(1.0F, TimelineTokens.ActiveMarkerRingStrokeDip * dpi)

            ' A surface-coloured disk one stroke wider than the ring is painted over the rail,
            ' which was drawn earlier. This interrupts the rail around the active marker.
            Using halo As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveSurfaceColor(ctx).WithAlpha(TimelineTokens.ActiveMarkerRailCutoutAlpha)
            }
                canvas.DrawCircle(center, radius + strokeWidth, halo)
            End Using

            Using ring As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = markerColor.WithAlpha(TimelineTokens.ActiveMarkerRingAlpha)
            }
                canvas.DrawCircle(center, radius, ring)
            End Using
        End Sub

        Private Sub DrawEmptyRow(canvas As SKCanvas, ctx As JalriRexContext, rowRect As SKRect, dpi As Single)
            ' The placeholder uses the normal row fill alpha and takes its corner radius directly
            ' from the token rather than through SafeRadius.
            Dim r As SKRect = PixelSnap.SnapRect(rowRect, dpi)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = ResolveSurfaceColor(ctx).WithAlpha(TimelineTokens.RowFillAlpha)}
                canvas.DrawRoundRect(r, TimelineTokens.RowRadiusDip * dpi, TimelineTokens.RowRadiusDip * dpi, fill)
            End Using
            ' The placeholder text is a fixed string, centred in the row.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No timeline items", r, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.BodyStrong,
                                      ResolveMutedTextColor(ctx).WithAlpha(TimelineTokens.MutedTextAlpha), ZenleNor.Values.TypographyTextPrimitives.TextAlign.Center)
        End Sub

        '=========================================================
        ' Interaction
        '=========================================================
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' A repaint is requested only when the hovered row actually changes. The row is found
            ' from the rectangles of the last paint.
            Dim index As Integer = HitTest(ptPx)
            If _hoveredIndex = index Then Return
            _hoveredIndex = index
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Non-left buttons return False so this control does not consume them.
            If button <> CInt(MouseButtons.Left) Then Return False
            ' The press is recorded and the left button is reported as handled whether or not a
            ' row was hit; only a row hit triggers a repaint.
            _pressedIndex = HitTest(ptPx)
            If _pressedIndex >= 0 Then
                InvalidateVisual()
                Return True
            End If
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' A click requires press and release over the same row, so releasing elsewhere cancels
            ' it.
            Dim index As Integer = HitTest(ptPx)
            Dim clicked As Boolean = index >= 0 AndAlso index = _pressedIndex
            _pressedIndex = -1

            If clicked Then
                ' Selection is set before ItemClicked is raised, so handlers read the new
                ' SelectedIndex. SelectedIndexChanged fires only if the index actually changed.
                SelectedIndex = index
                RaiseItemClickedSafe()
            End If

            ' The repaint here is unconditional because the pressed state has just been cleared.
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' The repaint is skipped when there is no hover or press state to clear.
            If _hoveredIndex = -1 AndAlso _pressedIndex = -1 Then Return
            _hoveredIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ' A cancel clears hover and press unconditionally and always repaints.
            _hoveredIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ' Losing host focus drops a pending press but keeps the hover highlight.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' With no items, keys are not handled and pass on to other handlers.
            If _items.Count = 0 Then Return False

            ' The policy maps the key and text direction to a step, so arrow meaning can mirror in
            ' right-to-left layout.
            Dim delta As Integer = DRAVOLIOTimelineVisualPolicy.ResolveKeyboardSelectionDelta(keyCode,
                                                                                         ResolveRightToLeft())
            If delta <> 0 Then
                ' No selection is treated as base index 0. The sum is then normalized against the
                ' count by the policy before it reaches the setter.
                SelectedIndex = DRAVOLIOTimelineVisualPolicy.NormalizeSelectedIndex(
                    Math.Max(0, _selectedIndex) + delta, _items.Count)
                Return True
            End If

            Select Case keyCode
                ' Home and End go through the setter, so events fire only when the index actually
                ' moves.
                Case Keys.Home
                    SelectedIndex = 0
                    Return True
                Case Keys.End
                    SelectedIndex = _items.Count - 1
                    Return True
                ' Enter and Space raise ItemClicked for the current selection without changing it.
                ' The key is consumed even when nothing is selected.
                Case Keys.Enter, Keys.Space
                    If _selectedIndex >= 0 Then RaiseItemClickedSafe()
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Keyboard focus eligibility is delegated to the composite-content policy, using the
            ' shared contract and the current visibility and enabled state.
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract,
                                                                          Visible,
                                                                          Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            ' Pointer focus likewise follows the composite-content policy for this contract and
            ' state.
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract,
                                                                                       Visible,
                                                                                       Enabled,
                                                                                       False)
        End Function

        Private Overloads Function HitTest(ptPx As SKPoint) As Integer
            ' An empty timeline never hits, even though the placeholder rectangle is stored.
            If _items.Count = 0 Then Return -1
            For i As Integer = 0 To _hitRects.Count - 1
                ' After RemoveItemAt the rectangle list can be longer than _items until the next
                ' paint. This bound stops stale rectangles from mapping to nonexistent items.
                If i >= _items.Count Then Exit For
                Dim r As SKRect = _hitRects(i)
                ' Edges are inclusive and the first match wins, so a point on a shared edge
                ' resolves to the lower index.
                If ptPx.X >= r.Left AndAlso ptPx.X <= r.Right AndAlso
                   ptPx.Y >= r.Top AndAlso ptPx.Y <= r.Bottom Then Return i
            Next
            Return -1
        End Function

        '=========================================================
        ' Internal Helpers
        '=========================================================
        Private Function NormalizeSelection(value As Integer) As Integer
            ' Range handling for out-of-range values and an empty list is defined entirely by the
            ' policy, given the current count.
            Return DRAVOLIOTimelineVisualPolicy.NormalizeSelectedIndex(value, _items.Count)
        End Function

        Private Sub RaiseItemsChangedSafe()
            ' Handler exceptions go to the silencer, so a failing subscriber cannot abort the
            ' mutation or input handler that raised the event. Steps after the raise, such as
            ' InvalidateVisual, still run.
            Try
                RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                          "DRAVOLIOTimeline.ItemsChanged",
                                                          "RaiseItemsChangedSafe")
            End Try
        End Sub

        Private Sub RaiseSelectedIndexChangedSafe()
            Try
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                          "DRAVOLIOTimeline.SelectedIndexChanged",
                                                          "RaiseSelectedIndexChangedSafe")
            End Try
        End Sub

        Private Sub RaiseItemClickedSafe()
            Try
                RaiseEvent ItemClicked(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                          "DRAVOLIOTimeline.ItemClicked",
                                                          "RaiseItemClickedSafe")
            End Try
        End Sub

        Friend Shared Function CreateTimelineReadinessManifest() As DRAVOLIOTimelineReadinessManifest
            ' The manifest is produced by the manifest type itself; this only exposes it through
            ' the control.
            Return DRAVOLIOTimelineReadinessManifest.CreateCurrent()
        End Function

        Private Shared Function NormalizeText(value As String, fallback As String) As String
            Return DRAVOLIOTimelineVisualPolicy.NormalizeText(value, fallback)
        End Function

        Private Shared Function ResolveRightToLeft() As Boolean
            ' Direction comes from the policy given an empty string, not from the text of any
            ' item.
            Return DRAVOLIOTimelineVisualPolicy.ResolveTextIsRtl(String.Empty)
        End Function

        Private Shared Function ResolveSurfaceColor(ctx As JalriRexContext) As SKColor
            ' Without a surface theme, white is used.
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then Return ctx.SurfaceTheme.SurfaceMid
            Return New SKColor(255, 255, 255)
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
            Return ZenleNor.Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText
            Return SKColors.Gray
        End Function

        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            ' Accent precedence is brand primary, then semantic Info, then a fixed blue.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.DodgerBlue
        End Function

        Private Shared Function ResolveStateColor(ctx As JalriRexContext, state As DRAVOLIOTimelineItemState) As SKColor
            ' With a semantic theme, Current and every unlisted state use the accent colour.
            ' Without one, the fixed table below applies even if a brand theme exists, so Current
            ' falls back to DodgerBlue.
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Select Case state
                    Case DRAVOLIOTimelineItemState.Completed
                        Return ctx.SemanticTheme.Success
                    Case DRAVOLIOTimelineItemState.Current
                        Return ResolveAccentColor(ctx)
                    Case DRAVOLIOTimelineItemState.Warning
                        Return ctx.SemanticTheme.Warning
                    Case DRAVOLIOTimelineItemState.Error
                        Return ctx.SemanticTheme.Danger
                    Case DRAVOLIOTimelineItemState.Disabled
                        Return ResolveMutedTextColor(ctx)
                    Case Else
                        Return ResolveAccentColor(ctx)
                End Select
            End If

            Select Case state
                Case DRAVOLIOTimelineItemState.Completed
                    Return SKColors.SeaGreen
                Case DRAVOLIOTimelineItemState.Warning
                    Return SKColors.Goldenrod
                Case DRAVOLIOTimelineItemState.Error
                    Return SKColors.IndianRed
                Case DRAVOLIOTimelineItemState.Disabled
                    Return SKColors.Gray
                Case Else
                    Return SKColors.DodgerBlue
            End Select
        End Function

        Private Shared Function ResolveItemTextColor(ctx As JalriRexContext, state As DRAVOLIOTimelineItemState) As SKColor
            ' Disabled titles use muted text at the disabled alpha; every other state uses primary
            ' text at the normal alpha.
            If state = DRAVOLIOTimelineItemState.Disabled Then Return ResolveMutedTextColor(ctx).WithAlpha(TimelineTokens.DisabledTextAlpha)
            Return ResolvePrimaryTextColor(ctx).WithAlpha(TimelineTokens.TextAlpha)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposedLocal Then Return
            _disposedLocal = True
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
