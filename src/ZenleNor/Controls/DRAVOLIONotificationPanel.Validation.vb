' Measures and paints the notification panel, and turns pointer input into hover, press and
' read-state changes. Measured height comes from the number of stored notifications. Render draws
' the card, a header with a count pill, and then either an empty state or as many rows as fit.
' Each painted row records its pixel rectangle in the hit list, which Render clears first, so the
' mouse handlers test points against the last painted layout. Releasing the left button over the
' row that was pressed marks it read and raises NotificationsChanged, and theme colours fall back
' to fixed values when the context has no theme.
Imports System
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp
Imports ZenleNor.Layout

Namespace ZenleNor.Controls

    Partial Public NotInheritable Class DRAVOLIONotificationPanel
        Inherits DRAVOLIOControlBase
        Implements ZenleNor.Composition.IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Runs the full intrinsic measurement with the control's current SizeIntent and keeps only
        ''' the desired size; GetMinLayoutSize runs the same measurement and keeps the minimum.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Height depends only on how many notifications are stored, not on the space offered. An
        ''' empty panel uses the empty-state height; otherwise the measured row count is the item
        ''' count clamped between MinimumVisibleRows and DefaultVisibleRows.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As ZenleNor.Layout.DRAVOLIOSizeContext, intent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim metricContext As ZenleNor.Layout.DRAVOLIOSizeContext = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' For example, if DefaultVisibleRows were 3 and MinimumVisibleRows 1, five items give
            ' Max(1, Min(5, 3)) = 3 rows, so notifications beyond the default do not grow the
            ' preferred height.
            Dim visibleRows As Integer = Math.Max(NotificationPanelTokens.MinimumVisibleRows, Math.Min(_items.Count, NotificationPanelTokens.DefaultVisibleRows))
            ' Rows are separated by one gap fewer than the row count, so 3 rows contribute 3 row
            ' heights and 2 gaps; Max keeps the gap count at zero for a single row.
            Dim rowsHeight As Single = If(_items.Count = 0, NotificationPanelTokens.EmptyStateHeightDip, visibleRows * NotificationPanelTokens.RowHeightDip + Math.Max(0, visibleRows - 1) * NotificationPanelTokens.RowGapDip)
            ' Desired width is the fixed default token; desired height adds a fixed 58 DIP and the
            ' bottom padding to the rows height.
            Dim desired As New SKSize(NotificationPanelTokens.DefaultWidthDip, 58.0F + rowsHeight + NotificationPanelTokens.PaddingBottomDip)
            Dim minimum As New SKSize(NotificationPanelTokens.MinWidthDip, NotificationPanelTokens.MinHeightDip)
            Dim contentInset As New ZenleNor.Layout.DRAVOLIOLayoutInset(NotificationPanelTokens.PaddingLeftDip, NotificationPanelTokens.PaddingTopDip, NotificationPanelTokens.PaddingRightDip, NotificationPanelTokens.PaddingBottomDip)
            ' The measured sizes go to the resolver with an unbounded maximum, the normalized
            ' intent and the panel padding as content inset, and the resolver produces the final
            ' desired and minimum sizes.
            Return ZenleNor.Layout.DRAVOLIOSizeResolver.FromMeasured(desired, minimum, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), ZenleNor.Layout.DRAVOLIOSize.Normalize(intent), metricContext, True, True, contentInset, ZenleNor.Layout.DRAVOLIOLayoutInset.Empty, ZenleNor.Layout.DRAVOLIOLayoutInset.Empty, False)
        End Function

        ''' <summary>
        ''' Converts the layout measure context into a size context, and lets EnsureContext produce
        ''' one when the caller passed Nothing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                Return ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Paints in pixel space. The early returns before _hits.Clear leave the previous hit
        ''' rectangles in place, while any return after it leaves the list empty, so rows that were
        ''' not redrawn stop being clickable.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            _contract.AssertConsumable()

            ' The bounds are snapped with the safe DPI, and the size check is repeated on the
            ' snapped rectangle before anything is drawn.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The card surface uses the snapped DPI, but the header and content use the layout
            ' plan's MetricDpi, so every DIP token below is scaled by that value.
            Dim layout As DRAVOLIONotificationPanelLayoutPlan = DRAVOLIONotificationPanelLayoutPlan.Create(ctx, bounds, SizeIntent)
            Dim metricDpi As Single = layout.MetricDpi
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, ZenleNor.Theming.DRAVOLIOCardVisualStyle.Secondary)
            DrawHeader(canvas, ctx, bounds, metricDpi)
            Dim content As SKRect = layout.ContentRectPx
            _hits.Clear()
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            ' With no notifications only the empty state is drawn and no hit rectangles are added,
            ' so mouse-down finds no row and returns False.
            If _items.Count = 0 Then
                DrawEmptyState(canvas, ctx, content, metricDpi)
                Return
            End If

            DrawRows(canvas, ctx, content, metricDpi)
        End Sub

        ''' <summary>
        ''' The title strip spans the padded width at the top of the card. The count pill is placed
        ''' right-aligned and vertically centred inside the same strip, over the end of the title
        ''' area.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Dim left As Single = bounds.Left + NotificationPanelTokens.PaddingLeftDip * dpi
            Dim top As Single = bounds.Top + NotificationPanelTokens.PaddingTopDip * dpi
            Dim right As Single = bounds.Right - NotificationPanelTokens.PaddingRightDip * dpi
            Dim titleRect As New SKRect(left, top, right, top + NotificationPanelTokens.HeaderHeightDip * dpi)
            If titleRect.Width <= 1.0F OrElse titleRect.Height <= 1.0F Then Return

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, ResolveTitleText(), titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, ResolveTitleColor(ctx), TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            ' No pill is drawn when the content policy returns a blank count text.
            Dim countText As String = ResolveCountText()
            If Not String.IsNullOrWhiteSpace(countText) Then
                ' Pill width grows with text length but is at least 54 DIP and at most 42% of the
                ' title strip. At dpi 1 a 2-character text gives Max(54, 16 + 22) = 54, a
                ' 6-character text gives 48 + 22 = 70, and a 150-pixel strip caps the latter at
                ' 63.
                Dim pillWidth As Single = Math.Min(titleRect.Width * 0.42F, Math.Max(54.0F * dpi, countText.Length * 8.0F * dpi + 22.0F * dpi))
                Dim pillHeight As Single = NotificationPanelTokens.HeaderBadgeHeightDip * dpi
                Dim pillRect As New SKRect(titleRect.Right - pillWidth, titleRect.MidY - pillHeight / 2.0F, titleRect.Right, titleRect.MidY + pillHeight / 2.0F)
                DrawCountPill(canvas, ctx, pillRect, countText, dpi)
            End If
        End Sub

        ''' <summary>
        ''' Draws a capsule whose radius is half its height (at least 2). It is filled and stroked
        ''' with the accent colour at separate token alphas, and the text is drawn centred on top.
        ''' </summary>
        Private Sub DrawCountPill(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, text As String, dpi As Single)
            Dim accent As SKColor = ResolveAccentColor(ctx)
            Dim radius As Single = Math.Max(2.0F, bounds.Height / 2.0F)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(NotificationPanelTokens.CountPillFillAlpha)}
                canvas.DrawRoundRect(bounds, radius, radius, fill)
            End Using
            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = 1.0F * dpi, .Color = accent.WithAlpha(NotificationPanelTokens.CountPillStrokeAlpha)}
                canvas.DrawRoundRect(bounds, radius, radius, stroke)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, bounds, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, ResolveTitleColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Draws a centred circular badge near the top of the content area with a stroked arc and a
        ''' vertical line over it, then a centred title and message below it.
        ''' </summary>
        Private Sub DrawEmptyState(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Dim accent As SKColor = ResolveAccentColor(ctx)
            Dim bellSize As Single = NotificationPanelTokens.EmptyIconDiameterDip * dpi
            Dim bellRect As New SKRect(bounds.MidX - bellSize / 2.0F, bounds.Top + NotificationPanelTokens.EmptyIconTopDip * dpi, bounds.MidX + bellSize / 2.0F, bounds.Top + NotificationPanelTokens.EmptyIconTopDip * dpi + bellSize)
            Using glow As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(NotificationPanelTokens.EmptyIconFillAlpha)}
                canvas.DrawOval(bellRect, glow)
            End Using
            Using iconPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, bellSize * 0.065F), .Color = accent.WithAlpha(NotificationPanelTokens.EmptyIconStrokeAlpha)}
                ' In Skia's clockwise, y-down angle convention, an arc from 205 degrees sweeping
                ' 130 degrees ends at 335 degrees, so it runs across the upper part of the oval.
                canvas.DrawArc(bellRect, 205.0F, 130.0F, False, iconPaint)
                canvas.DrawLine(bellRect.MidX, bellRect.Top + bellRect.Height * 0.28F, bellRect.MidX, bellRect.Bottom - bellRect.Height * 0.28F, iconPaint)
            End Using

            ' Each text rectangle ends a fixed distance below the badge or the title, so a larger
            ' gap token leaves a shorter rectangle rather than moving the bottom edge.
            Dim titleRect As New SKRect(bounds.Left, bellRect.Bottom + NotificationPanelTokens.EmptyTitleGapDip * dpi, bounds.Right, bellRect.Bottom + 34.0F * dpi)
            Dim messageRect As New SKRect(bounds.Left, titleRect.Bottom + NotificationPanelTokens.EmptyMessageGapDip * dpi, bounds.Right, titleRect.Bottom + 28.0F * dpi)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, ResolveEmptyTitleText(), titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolveTitleColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, ResolveEmptyMessageText(), messageRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolveMessageColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawRows(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            Dim rowHeight As Single = NotificationPanelTokens.RowHeightDip * dpi
            Dim gap As Single = NotificationPanelTokens.RowGapDip * dpi
            ' Counts how many rows fit, stacked from the top; adding one gap to the height
            ' accounts for the last row needing no trailing gap. For example, 60 px rows, 8 px
            ' gaps and 200 px of content give Floor(208 / 68) = 3 rows. At least one row is
            ' requested, and the content policy reconciles that with the item count.
            Dim visibleRows As Integer = Math.Max(1, CInt(Math.Floor((bounds.Height + gap) / Math.Max(1.0F, rowHeight + gap))))
            Dim rowCount As Integer = DRAVOLIONotificationPanelContentPolicy.NormalizeVisibleRows(_items.Count, visibleRows)

            ' rowCount must not exceed _items.Count or the indexer throws; that bound depends on
            ' NormalizeVisibleRows. Items past rowCount are not painted and get no hit rectangle.
            For index As Integer = 0 To rowCount - 1
                Dim top As Single = bounds.Top + index * (rowHeight + gap)
                Dim rowRect As New SKRect(bounds.Left, top, bounds.Right, top + rowHeight)
                DrawRow(canvas, ctx, rowRect, dpi, _items(index), index)
            Next
        End Sub

        ''' <summary>
        ''' Paints one row in a fixed order (fill, tone accent strip, frame, status dot, text, meta)
        ''' and records its hit rectangle last. A row stopped by any guard is therefore also not
        ''' clickable.
        ''' </summary>
        Private Sub DrawRow(canvas As SKCanvas, ctx As JalriRexContext, row As SKRect, dpi As Single, item As NotificationInfo, index As Integer)
            If item Is Nothing OrElse row.Width <= 1.0F OrElse row.Height <= 1.0F Then Return

            ' The row is re-snapped and given a clamped radius; when no geometry results, the
            ' whole row is skipped.
            Dim rowSurface As NotificationRowSurfaceGeometry = ResolveNotificationRowSurfaceGeometry(row, dpi)
            If Not rowSurface.HasValue Then Return
            Dim toneColor As SKColor = ResolveToneColor(ctx, item.Tone)
            ' Hover and press state are list indices set by the mouse handlers, compared against
            ' the position being painted.
            Dim hovered As Boolean = index = _hoverIndex
            Dim pressed As Boolean = index = _pressedIndex

            DrawRowMaterial(canvas, ctx, rowSurface, item.IsUnread, hovered, pressed)
            DrawIntegratedRowAccent(canvas, rowSurface, toneColor)
            ' Hovered rows also get the stronger unread stroke alpha, because the frame's flag is
            ' unread OR hovered.
            DrawRowFrame(canvas, rowSurface, toneColor, item.IsUnread OrElse hovered)

            Dim dotRadius As Single = If(item.IsUnread, NotificationPanelTokens.UnreadDotRadiusDip * rowSurface.Dpi, NotificationPanelTokens.ReadDotRadiusDip * rowSurface.Dpi)
            Using dotPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = toneColor.WithAlpha(If(item.IsUnread, NotificationPanelTokens.UnreadDotAlpha, NotificationPanelTokens.ReadDotAlpha))}
                canvas.DrawCircle(rowSurface.Bounds.Left + NotificationPanelTokens.RowDotCenterXDip * rowSurface.Dpi, rowSurface.Bounds.Top + NotificationPanelTokens.RowDotCenterYDip * rowSurface.Dpi, dotRadius, dotPaint)
            End Using

            ' The text column starts after the dot. It gives up a slot on the right for each meta
            ' element DrawRowMeta will draw, under the same conditions, so text and meta do not
            ' overlap.
            Dim textLeft As Single = rowSurface.Bounds.Left + NotificationPanelTokens.RowTextLeftDip * rowSurface.Dpi
            Dim textRight As Single = rowSurface.Bounds.Right - NotificationPanelTokens.RowPaddingRightDip * rowSurface.Dpi
            If _showTimestamps AndAlso Not String.IsNullOrWhiteSpace(item.TimestampText) Then
                textRight -= NotificationPanelTokens.TimestampSlotWidthDip * rowSurface.Dpi
            End If
            If Not String.IsNullOrWhiteSpace(item.ActionText) Then
                textRight -= NotificationPanelTokens.ActionSlotWidthDip * rowSurface.Dpi
            End If

            ' Max keeps both text rectangles at least 4 DIP wide when the meta slots use up the
            ' row width.
            Dim titleRect As New SKRect(textLeft, rowSurface.Bounds.Top + NotificationPanelTokens.RowTitleTopDip * rowSurface.Dpi, System.Math.Max(textLeft + 4.0F * rowSurface.Dpi, textRight), rowSurface.Bounds.Top + 31.0F * rowSurface.Dpi)
            Dim messageRect As New SKRect(textLeft, titleRect.Bottom + NotificationPanelTokens.RowMessageGapDip * rowSurface.Dpi, System.Math.Max(textLeft + 4.0F * rowSurface.Dpi, textRight), titleRect.Bottom + 27.0F * rowSurface.Dpi)
            ' Direction is judged on the title and message together, so both lines share one
            ' alignment.
            Dim textAlign As TypographyTextPrimitives.TextAlign = If(DRAVOLIONotificationPanelContentPolicy.ResolveTextIsRtl(item.Title & " " & item.Message), _
                                                                     TypographyTextPrimitives.TextAlign.Right, _
                                                                     TypographyTextPrimitives.TextAlign.Left)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, rowSurface.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolveTitleColor(ctx), textAlign, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Message, messageRect, rowSurface.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolveMessageColor(ctx), textAlign, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            DrawRowMeta(canvas, ctx, rowSurface.Bounds, rowSurface.Dpi, item, toneColor)
            ' The hit rectangle is the snapped surface bounds, which is the same area the fill and
            ' frame cover.
            _hits.Add(New NotificationRowHit(index, rowSurface.Bounds))
        End Sub

        ''' <summary>
        ''' Returns geometry with HasValue False when the row is one pixel or less in either
        ''' dimension, before or after snapping. The radius is the row-radius token capped at half
        ''' the shorter side, so a short row becomes a capsule instead of having overlapping
        ''' corners.
        ''' </summary>
        Private Shared Function ResolveNotificationRowSurfaceGeometry(row As SKRect, dpi As Single) As NotificationRowSurfaceGeometry
            Dim geometry As NotificationRowSurfaceGeometry
            geometry.Bounds = SKRect.Empty
            geometry.Radius = 0.0F
            geometry.Dpi = PixelSnap.SafeDpi(dpi)
            geometry.HasValue = False

            If row.Width <= 1.0F OrElse row.Height <= 1.0F Then Return geometry
            Dim rowRect As SKRect = PixelSnap.SnapRect(row, geometry.Dpi)
            If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then Return geometry

            geometry.Bounds = rowRect
            geometry.Radius = PixelSnap.SafeRadius(Math.Min(NotificationPanelTokens.RowRadiusDip * geometry.Dpi, Math.Min(rowRect.Width, rowRect.Height) / 2.0F))
            ' A row whose radius comes out at zero is treated as having no geometry.
            geometry.HasValue = geometry.Radius > 0.0F
            Return geometry
        End Function

        ''' <summary>
        ''' The fill colour comes from ResolveRowFillColor, so the unread, hover and press states
        ''' each make the surface colour more opaque.
        ''' </summary>
        Private Shared Sub DrawRowMaterial(canvas As SKCanvas, ctx As JalriRexContext, surface As NotificationRowSurfaceGeometry, unread As Boolean, hovered As Boolean, pressed As Boolean)
            If canvas Is Nothing OrElse Not surface.HasValue Then Return

            Using rowPath As SKPath = BuildNotificationRowPath(surface.Bounds, surface.Radius)
                Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = ResolveRowFillColor(ctx, unread, hovered, pressed)}
                    canvas.DrawPath(rowPath, fillPaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Paints a gradient strip at the left edge, clipped to the rounded row so it follows the
        ''' row's corners; its width is the token clamped to the row width.
        ''' </summary>
        Private Shared Sub DrawIntegratedRowAccent(canvas As SKCanvas, surface As NotificationRowSurfaceGeometry, toneColor As SKColor)
            If canvas Is Nothing OrElse Not surface.HasValue Then Return
            Dim accentWidth As Single = Math.Min(NotificationPanelTokens.RowAccentPanelWidthDip * surface.Dpi, surface.Bounds.Width)
            If accentWidth <= 0.5F Then Return

            Dim accentRect As New SKRect(surface.Bounds.Left, surface.Bounds.Top, surface.Bounds.Left + accentWidth, surface.Bounds.Bottom)
            accentRect = PixelSnap.SnapRect(accentRect, surface.Dpi)
            If accentRect.Width <= 0.5F OrElse accentRect.Height <= 0.5F Then Return

            ' Save and RestoreToCount in Finally undo the clip even if drawing throws; otherwise
            ' the frame, text and later rows would stay clipped to this row.
            Dim saveCount As Integer = canvas.Save()
            Try
                Using rowPath As SKPath = BuildNotificationRowPath(surface.Bounds, surface.Radius)
                    canvas.ClipPath(rowPath, SKClipOperation.Intersect, True)
                End Using
                ' The gradient runs left to right: from the tone mixed 8% toward white at the fill
                ' alpha, to the plain tone at the end alpha. Clamp holds the end colours outside
                ' that span.
                Using gradient As SKShader = SKShader.CreateLinearGradient(New SKPoint(accentRect.Left, accentRect.MidY), New SKPoint(accentRect.Right, accentRect.MidY), New SKColor() {ColorMath.Mix(toneColor, SKColors.White, 0.08F).WithAlpha(NotificationPanelTokens.RowAccentPanelFillAlpha), toneColor.WithAlpha(NotificationPanelTokens.RowAccentPanelEndAlpha)}, Nothing, SKShaderTileMode.Clamp)
                    Using accentPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Shader = gradient}
                        canvas.DrawRect(accentRect, accentPaint)
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(saveCount)
            End Try
        End Sub

        ''' <summary>
        ''' Strokes the same rounded path one DIP wide, never thinner than one pixel, and the unread
        ''' argument chooses the stroke alpha.
        ''' </summary>
        Private Shared Sub DrawRowFrame(canvas As SKCanvas, surface As NotificationRowSurfaceGeometry, toneColor As SKColor, unread As Boolean)
            If canvas Is Nothing OrElse Not surface.HasValue Then Return

            Using rowPath As SKPath = BuildNotificationRowPath(surface.Bounds, surface.Radius)
                Using strokePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, surface.Dpi)}
                    strokePaint.Color = toneColor.WithAlpha(If(unread, NotificationPanelTokens.UnreadRowStrokeAlpha, NotificationPanelTokens.ReadRowStrokeAlpha))
                    canvas.DrawPath(rowPath, strokePaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Each drawing step builds and disposes its own path, so a row's rounded shape is built up
        ''' to three times per paint.
        ''' </summary>
        Private Shared Function BuildNotificationRowPath(bounds As SKRect, radius As Single) As SKPath
            Dim rowPath As New SKPath()
            rowPath.AddRoundRect(bounds, radius, radius, SKPathDirection.Clockwise)
            Return rowPath
        End Function

        ''' <summary>
        ''' Lays meta items out from the right edge leftwards with a moving cursor. The timestamp
        ''' takes the rightmost slot; the action pill sits to its left after MetaGap, or at the
        ''' right edge when no timestamp is shown. Max with row.Left keeps each slot's left edge
        ''' inside the row.
        ''' </summary>
        Private Sub DrawRowMeta(canvas As SKCanvas, ctx As JalriRexContext, row As SKRect, dpi As Single, item As NotificationInfo, toneColor As SKColor)
            Dim rightCursor As Single = row.Right - NotificationPanelTokens.RowPaddingRightDip * dpi
            If _showTimestamps AndAlso Not String.IsNullOrWhiteSpace(item.TimestampText) Then
                Dim timestampRect As New SKRect(System.Math.Max(row.Left, rightCursor - NotificationPanelTokens.TimestampSlotWidthDip * dpi), row.Top + NotificationPanelTokens.RowTimestampTopDip * dpi, rightCursor, row.Top + 28.0F * dpi)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.TimestampText, timestampRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, ResolveMutedColor(ctx), TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                rightCursor = timestampRect.Left - NotificationPanelTokens.MetaGapDip * dpi
            End If

            If Not String.IsNullOrWhiteSpace(item.ActionText) Then
                ' The action pill is anchored to the row bottom, from 33 DIP above it down to
                ' ActionBottomDip above it, and its radius makes it a capsule.
                Dim actionRect As New SKRect(System.Math.Max(row.Left, rightCursor - NotificationPanelTokens.ActionSlotWidthDip * dpi), row.Bottom - 33.0F * dpi, rightCursor, row.Bottom - NotificationPanelTokens.ActionBottomDip * dpi)
                Dim actionRadius As Single = System.Math.Max(2.0F, actionRect.Height / 2.0F)
                Using actionFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = toneColor.WithAlpha(NotificationPanelTokens.ActionFillAlpha)}
                    canvas.DrawRoundRect(actionRect, actionRadius, actionRadius, actionFill)
                End Using
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.ActionText, actionRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, ResolveTitleColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Each semantic tone maps to its theme colour, and any other normalized tone maps to the
        ''' brand primary. When the needed theme is missing, control falls out of the Select to the
        ''' semantic Info colour and then to gray; a missing context gives gray at once.
        ''' </summary>
        Private Shared Function ResolveToneColor(ctx As JalriRexContext, tone As DRAVOLIOToastTone) As SKColor
            If ctx Is Nothing Then Return SKColors.Gray

            Select Case NormalizeTone(tone)
                Case DRAVOLIOToastTone.Success
                    If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Success
                Case DRAVOLIOToastTone.Warning
                    If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Warning
                Case DRAVOLIOToastTone.Danger
                    If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Danger
                Case DRAVOLIOToastTone.Info
                    If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
                Case Else
                    If ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            End Select

            If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.Gray
        End Function

        ''' <summary>
        ''' Accent preference is brand primary, then semantic Info, then gray.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.Gray
        End Function

        ''' <summary>
        ''' The three text colours share one pattern: the context's text theme when present,
        ''' otherwise the static colour values, with the same token alpha in both cases.
        ''' </summary>
        Private Shared Function ResolveTitleColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(NotificationPanelTokens.TitleTextAlpha)
            Return ZenleNor.Values.Color.Text.Primary.WithAlpha(NotificationPanelTokens.TitleTextAlpha)
        End Function

        Private Shared Function ResolveMessageColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(NotificationPanelTokens.MessageTextAlpha)
            Return ZenleNor.Values.Color.Text.Secondary.WithAlpha(NotificationPanelTokens.MessageTextAlpha)
        End Function

        Private Shared Function ResolveMutedColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText.WithAlpha(NotificationPanelTokens.MutedTextAlpha)
            Return ZenleNor.Values.Color.Text.Muted.WithAlpha(NotificationPanelTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' Alpha starts at 82 for unread rows and 42 for read rows, plus 18 when hovered and 32
        ''' when pressed. An unread row that is hovered and pressed gets 82 + 18 + 32 = 132, and Min
        ''' keeps the byte conversion in range. Without a surface theme the base colour is white.
        ''' </summary>
        Private Shared Function ResolveRowFillColor(ctx As JalriRexContext, unread As Boolean, hovered As Boolean, pressed As Boolean) As SKColor
            Dim baseColor As SKColor = SKColors.White
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then baseColor = ctx.SurfaceTheme.SurfaceMid
            Dim alpha As Integer = If(unread, 82, 42)
            If hovered Then alpha += 18
            If pressed Then alpha += 32
            Return baseColor.WithAlpha(CByte(System.Math.Min(255, alpha)))
        End Function

        ''' <summary>
        ''' Repaints only when the hovered row changes; a point over no recorded row sets hover to
        ''' -1.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hit As NotificationRowHit = HitTestRow(ptPx)
            Dim newIndex As Integer = If(hit Is Nothing, -1, hit.Index)
            If newIndex = _hoverIndex Then Return
            _hoverIndex = newIndex
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Only a left press on a recorded row is consumed. It records that row so the release can
        ''' be matched against it.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> System.Windows.Forms.MouseButtons.Left Then Return False
            Dim hit As NotificationRowHit = HitTestRow(ptPx)
            If hit Is Nothing Then Return False
            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Clears the press first, so every left release ends the pressed visual, and counts a
        ''' click only when the release lands on the same row. Clicking an unread row marks it read
        ''' and raises NotificationsChanged; clicking a read row is consumed but changes nothing.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> System.Windows.Forms.MouseButtons.Left Then Return False
            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1

            Dim hit As NotificationRowHit = HitTestRow(ptPx)
            If hit IsNot Nothing AndAlso hit.Index = pressed Then
                ' The range check covers hit rectangles recorded before the list shrank.
                If hit.Index >= 0 AndAlso hit.Index < _items.Count AndAlso _items(hit.Index).IsUnread Then
                    _items(hit.Index).IsUnread = False
                    RaiseNotificationsChangedSafe()
                End If
                InvalidateVisual()
                Return True
            End If

            InvalidateVisual()
            Return False
        End Function

        ''' <summary>
        ''' Returns early when nothing is set, so leaving an idle panel causes no repaint.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            If _hoverIndex < 0 AndAlso _pressedIndex < 0 Then Return
            _hoverIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Cancel and lost focus clear only the press; hover stays until the pointer moves or
        ''' leaves.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            If _pressedIndex < 0 Then Return
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            If _pressedIndex < 0 Then Return
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' All three texts go through NormalizeText, which uses the content policy's
        ''' NormalizeMessage with the given fallback.
        ''' </summary>
        Private Function ResolveTitleText() As String
            Return NormalizeText(_title, "Notifications")
        End Function

        Private Function ResolveEmptyTitleText() As String
            Return NormalizeText(_emptyTitle, "All clear")
        End Function

        Private Function ResolveEmptyMessageText() As String
            Return NormalizeText(_emptyMessage, "No notifications to show")
        End Function

        ''' <summary>
        ''' Built by the content policy from the total and unread counts.
        ''' </summary>
        Private Function ResolveCountText() As String
            Return DRAVOLIONotificationPanelContentPolicy.ResolveCountText(_items.Count, UnreadCount)
        End Function

        ''' <summary>
        ''' Returns the first recorded row, in paint order, whose rectangle contains the point; the
        ''' point and the rectangles are both in pixels.
        ''' </summary>
        Private Function HitTestRow(point As SKPoint) As NotificationRowHit
            For Each hit As NotificationRowHit In _hits
                If hit.Rect.Contains(point.X, point.Y) Then Return hit
            Next
            Return Nothing
        End Function

        Friend Shared Function CreateNotificationPanelReadinessManifest() As DRAVOLIONotificationPanelReadinessManifest
            Return DRAVOLIONotificationPanelReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' Any index outside the current list, including any index when the list is empty, throws
        ''' ArgumentOutOfRangeException naming index.
        ''' </summary>
        Private Sub ValidateIndex(index As Integer)
            If index < 0 OrElse index >= _items.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
        End Sub

        Private Shared Function NormalizeText(value As String, fallback As String) As String
            Return DRAVOLIONotificationPanelContentPolicy.NormalizeMessage(value, fallback)
        End Function

        Private Shared Function NormalizeTone(value As DRAVOLIOToastTone) As DRAVOLIOToastTone
            Return DRAVOLIONotificationPanelContentPolicy.NormalizeTone(value)
        End Function

        ''' <summary>
        ''' Immutable pairing of a list index with the pixel rectangle where that row was last
        ''' painted.
        ''' </summary>
        Private NotInheritable Class NotificationRowHit
            Friend Sub New(index As Integer, rect As SKRect)
                Me.Index = index
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property Index As Integer

            Friend ReadOnly Property Rect As SKRect
        End Class

        ''' <summary>
        ''' Normalizes every field at construction, using fallbacks for title and message; after
        ''' that the panel changes only IsUnread.
        ''' </summary>
        Private NotInheritable Class NotificationInfo
            Friend Sub New(title As String, message As String, tone As DRAVOLIOToastTone, timestampText As String, actionText As String, isUnread As Boolean)
                Me.Title = DRAVOLIONotificationPanelContentPolicy.NormalizeTitle(title, "Notification")
                Me.Message = DRAVOLIONotificationPanelContentPolicy.NormalizeMessage(message, "Notification message")
                Me.Tone = DRAVOLIONotificationPanelContentPolicy.NormalizeTone(tone)
                Me.TimestampText = DRAVOLIONotificationPanelContentPolicy.NormalizeTimestampText(timestampText)
                Me.ActionText = DRAVOLIONotificationPanelContentPolicy.NormalizeActionText(actionText)
                Me.IsUnread = isUnread
            End Sub

            Friend Property Title As String

            Friend Property Message As String

            Friend Property Tone As DRAVOLIOToastTone

            Friend Property TimestampText As String

            Friend Property ActionText As String

            Friend Property IsUnread As Boolean
        End Class

        ''' <summary>
        ''' Value type copied into each row drawing step; HasValue False tells the material, accent
        ''' and frame steps to draw nothing.
        ''' </summary>
        Private Structure NotificationRowSurfaceGeometry
            Friend Bounds As SKRect
            Friend Radius As Single
            Friend Dpi As Single
            Friend HasValue As Boolean
        End Structure
    End Class
End Namespace
