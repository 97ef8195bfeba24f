' Paints a property grid onto a Skia canvas: a rounded card surface, a title in the header band,
' then either an empty-state message or one line per precomputed row, all clipped to the grid
' rectangle. Draw is the single entry point. It resolves the DPI, snaps the bounds, draws the
' surface and title, then clips to the grid from DRAVOLIOPropertyGridTokens.ResolveGridRect before
' handing off to the row or empty-state painters. Row geometry comes ready-made in each
' DRAVOLIOPropertyGridRenderRow, so this code only chooses fills, pills and text placement. Colors
' come from the context's themes, with fixed fallback colors when a theme is absent.
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Rendering
Imports ZenleNor.Architecture
Imports ZenleNor.TextRendering

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOPropertyGridRenderer
        Friend Sub Draw(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect, title As String,
                        rows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow), selectedIndex As Integer,
                        hoverIndex As Integer, contract As DRAVOLIOResolvedComponentContract, Optional metricDpi As Single = 0.0F)
            ' A missing canvas or context silently draws nothing, but a missing contract is
            ' treated as a caller error and throws.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            ' Called before any drawing, passing the same five layers both as the declared layer
            ' set and as the set handed to RequireAnyLayer.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPropertyGrid)(
                NameOf(DRAVOLIOPropertyGridRenderer),
                contract,
                New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus}).RequireAnyLayer(
                New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus})

            ' A positive metricDpi from the caller takes priority over the context DPI; either
            ' value goes through PixelSnap.SafeDpi before use.
            Dim dpi As Single = If(metricDpi > 0.0F, PixelSnap.SafeDpi(metricDpi), PixelSnap.SafeDpi(ctx.Dpi))
            Dim bounds As SKRect = PixelSnap.SnapRectHalf(boundsPx)

            DrawSurface(canvas, ctx, bounds, dpi)
            DrawTitle(canvas, ctx, bounds, title, dpi)

            ' The grid sits 10 DIP in from the left, right and bottom and starts below the 38 DIP
            ' header; at DPI 1.5, bounds (0,0,300,400) give a grid of (15,57,285,385). A grid this
            ' thin still leaves the surface and title drawn.
            Dim grid As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(bounds, dpi)
            If grid.Width <= 1.0F OrElse grid.Height <= 1.0F Then Return

            ' The early return above comes before Save, so each Save here is matched by the
            ' Restore at the end; the clip cuts off rows that only partly overlap the grid.
            canvas.Save()
            canvas.ClipRect(grid, SKClipOperation.Intersect, False)

            ' A null list and an empty list both show the empty-state text instead of rows.
            If rows Is Nothing OrElse rows.Count = 0 Then
                DrawEmptyState(canvas, ctx, grid, dpi)
            Else
                DrawRows(canvas, ctx, grid, rows, selectedIndex, hoverIndex, dpi)
            End If

            canvas.Restore()
        End Sub

        Private Shared Sub DrawSurface(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single)
            ' Corner radius is 13 DIP scaled, never below 1 pixel.
            Dim radius As Single = Math.Max(1.0F, DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.SurfaceRadiusDip, dpi))
            ' When the surface gateway reports that it drew the card, the local gradient fallback
            ' below is skipped entirely.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardViewportSurface(
                canvas,
                ctx,
                rect,
                "auto",
                dpi,
                radius,
                1.0F,
                3,
                2,
                DRAVOLIOSurfaceFrameStrength.Level3) Then
                Return
            End If

            ' Without a frame-surface theme the fallback uses fixed light gradient and border
            ' colors.
            Dim frameTheme As IMASFrameSurfaceTheme = ResolveFrameTheme(ctx)
            Dim topColor As SKColor = If(frameTheme IsNot Nothing, frameTheme.SurfaceTop, New SKColor(248, 250, 252, 255))
            Dim bottomColor As SKColor = If(frameTheme IsNot Nothing, frameTheme.SurfaceBot, New SKColor(235, 240, 248, 255))
            Dim borderColor As SKColor = If(frameTheme IsNot Nothing, frameTheme.BorderHairline, New SKColor(190, 200, 214, 160))

            ' Vertical gradient from the top color at rect.Top to the bottom color at rect.Bottom;
            ' the Using block disposes the shader and both paints after the two round-rect draws.
            Using fillShader = SKShader.CreateLinearGradient(New SKPoint(rect.Left, rect.Top), New SKPoint(rect.Left, rect.Bottom),
                New SKColor() {topColor, bottomColor}, Nothing, SKShaderTileMode.Clamp),
                fillPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Shader = fillShader},
                borderPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .Color = borderColor, .StrokeWidth = Math.Max(1.0F, dpi)}
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
                canvas.DrawRoundRect(rect, radius, radius, borderPaint)
            End Using
        End Sub

        Private Shared Sub DrawTitle(canvas As SKCanvas, ctx As JalriRexContext, surfaceRect As SKRect, title As String, dpi As Single)
            ' Without typography no title is drawn at all, yet the surface above still is.
            If ctx.Typography Is Nothing Then Return
            Dim value As String = If(title, String.Empty).Trim()
            ' A null or whitespace-only title falls back to "Properties".
            If value.Length = 0 Then value = "Properties"
            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Title, ResolvePrimaryText(ctx))
            If paint Is Nothing Then Return

            Dim x As Single = surfaceRect.Left + DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.ContentInsetDip, dpi)
            ' Baseline sits 25 DIP below the surface top, inside the 38 DIP header band that
            ' ResolveGridRect leaves above the grid.
            Dim baseline As Single = surfaceRect.Top + DRAVOLIOPropertyGridTokens.ToPx(25.0F, dpi)
            DRAVOLIOShapedText.Draw(canvas, value, x, baseline, paint)
        End Sub

        Private Shared Sub DrawEmptyState(canvas As SKCanvas, ctx As JalriRexContext, gridRect As SKRect, dpi As Single)
            If ctx.Typography Is Nothing Then Return
            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolveMutedText(ctx))
            If paint Is Nothing Then Return

            Const text As String = "No properties"
            Dim width As Single = DRAVOLIOShapedText.MeasureWidth(text, paint)
            ' Centered horizontally with the baseline at the grid's vertical middle; Math.Max
            ' keeps text wider than the grid starting at the left edge instead of a negative
            ' offset.
            DRAVOLIOShapedText.Draw(canvas, text, gridRect.Left + Math.Max(0.0F, (gridRect.Width - width) / 2.0F), gridRect.Top + gridRect.Height / 2.0F, paint)
        End Sub

        Private Shared Sub DrawRows(canvas As SKCanvas, ctx As JalriRexContext, gridRect As SKRect,
                                    rows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow),
                                    selectedIndex As Integer, hoverIndex As Integer, dpi As Single)
            Dim frameTheme As IMASFrameSurfaceTheme = ResolveFrameTheme(ctx)
            Dim separator As SKColor = If(frameTheme IsNot Nothing, frameTheme.SeparatorHairline, New SKColor(180, 190, 204, 130))
            ' Selection uses alpha 38 and hover alpha 22 over the same accent, so a selected row
            ' reads stronger than a hovered one.
            Dim selectedFill As SKColor = ResolveAccent(ctx).WithAlpha(38)
            Dim hoverFill As SKColor = ResolveAccent(ctx).WithAlpha(22)
            Dim categoryFill As SKColor = If(frameTheme IsNot Nothing, frameTheme.SurfaceBot.WithAlpha(210), New SKColor(224, 232, 242, 210))
            Dim primaryText As SKColor = ResolvePrimaryText(ctx)
            Dim mutedText As SKColor = ResolveMutedText(ctx)

            ' Antialiasing is off so hairlines and fills land on whole pixels; fillPaint is reused
            ' and only its color changes per row.
            Using linePaint As New SKPaint With {.IsAntialias = False, .Style = SKPaintStyle.Stroke, .Color = separator, .StrokeWidth = Math.Max(1.0F, dpi)},
                fillPaint As New SKPaint With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                Dim namePaint As SKPaint = If(ctx.Typography IsNot Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, primaryText), Nothing)
                Dim valuePaint As SKPaint = If(ctx.Typography IsNot Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, mutedText), Nothing)
                Dim kindPaint As SKPaint = If(ctx.Typography IsNot Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, primaryText), Nothing)
                ' All three text paints are needed; if any is missing no rows are drawn, though
                ' the surface and title already are.
                If namePaint Is Nothing OrElse valuePaint Is Nothing OrElse kindPaint Is Nothing Then Return

                For Each row In rows
                    ' Rows lying wholly above or below the grid are skipped; partly visible rows
                    ' are drawn and trimmed by the grid clip.
                    If row Is Nothing OrElse row.RowRectPx.Bottom < gridRect.Top OrElse row.RowRectPx.Top > gridRect.Bottom Then Continue For

                    ' Category rows get their own fill and never show selection or hover
                    ' highlighting.
                    If row.IsCategory Then
                        fillPaint.Color = categoryFill
                        canvas.DrawRect(PixelSnap.SnapRectHalf(row.RowRectPx), fillPaint)
                        DrawCategoryRow(canvas, ctx, row, kindPaint, mutedText, dpi)
                    Else
                        ' Selection and hover are matched against EntryIndex, not the position in
                        ' the list; when both indexes name the same entry the selected fill wins.
                        If row.EntryIndex = selectedIndex Then
                            fillPaint.Color = selectedFill
                            canvas.DrawRect(PixelSnap.SnapRectHalf(row.RowRectPx), fillPaint)
                        ElseIf row.EntryIndex = hoverIndex Then
                            fillPaint.Color = hoverFill
                            canvas.DrawRect(PixelSnap.SnapRectHalf(row.RowRectPx), fillPaint)
                        End If

                        DrawClippedText(canvas, row.Name, row.NameRectPx, namePaint, dpi)
                        DrawValueCell(canvas, ctx, row, row.ValueRectPx, valuePaint, mutedText, ResolveAccent(ctx), dpi)
                        ' Vertical splitter at the left edge of the value cell, spanning the full
                        ' row height.
                        canvas.DrawLine(row.ValueRectPx.Left, row.RowRectPx.Top, row.ValueRectPx.Left, row.RowRectPx.Bottom, linePaint)
                    End If

                    ' Every drawn row, category or not, gets a bottom separator line.
                    canvas.DrawLine(row.RowRectPx.Left, row.RowRectPx.Bottom, row.RowRectPx.Right, row.RowRectPx.Bottom, linePaint)
                Next
            End Using
        End Sub

        Private Shared Sub DrawCategoryRow(canvas As SKCanvas, ctx As JalriRexContext, row As DRAVOLIOPropertyGridRenderRow,
                                           paint As SKPaint, mutedText As SKColor, dpi As Single)
            Dim labelRect As SKRect = row.NameRectPx
            DrawClippedText(canvas, row.Name, labelRect, paint, dpi)

            ' The collapsed/expanded label uses the last 72 DIP of the row, clipped like any other
            ' cell.
            Dim stateRect As New SKRect(row.RowRectPx.Right - DRAVOLIOPropertyGridTokens.ToPx(72.0F, dpi), row.RowRectPx.Top,
                                        row.RowRectPx.Right, row.RowRectPx.Bottom)
            Dim statePaint As SKPaint = If(ctx.Typography IsNot Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, mutedText), Nothing)
            If statePaint IsNot Nothing Then DrawClippedText(canvas, If(row.IsCategoryCollapsed, "collapsed", "expanded"), stateRect, statePaint, dpi)
        End Sub

        Private Shared Sub DrawValueCell(canvas As SKCanvas, ctx As JalriRexContext, row As DRAVOLIOPropertyGridRenderRow, valueRect As SKRect,
                                         valuePaint As SKPaint, mutedText As SKColor, accent As SKColor, dpi As Single)
            ' The match is exact and case-sensitive; only "BooleanValue" rows get the switch
            ' instead of text plus pills.
            If row.KindName = "BooleanValue" Then
                DrawBooleanValue(canvas, ctx, row, valueRect, mutedText, accent, dpi)
                Return
            End If

            ' The kind pill is the smaller of 72 DIP and 34% of the value width; at DPI 1 a 150 px
            ' value cell gives min(72, 51) = 51 px, inset 6 DIP from the right and 5 DIP top and
            ' bottom.
            Dim kindWidth As Single = Math.Min(DRAVOLIOPropertyGridTokens.ToPx(72.0F, dpi), valueRect.Width * 0.34F)
            Dim kindRect As New SKRect(valueRect.Right - kindWidth - DRAVOLIOPropertyGridTokens.ToPx(6.0F, dpi), valueRect.Top + DRAVOLIOPropertyGridTokens.ToPx(5.0F, dpi),
                                       valueRect.Right - DRAVOLIOPropertyGridTokens.ToPx(6.0F, dpi), valueRect.Bottom - DRAVOLIOPropertyGridTokens.ToPx(5.0F, dpi))
            ' Value text stops 4 DIP short of the leftmost pill and is clipped there.
            Dim textRect As New SKRect(valueRect.Left, valueRect.Top, kindRect.Left - DRAVOLIOPropertyGridTokens.ToPx(If(row.IsEditable, 4.0F, 64.0F), dpi), valueRect.Bottom)

            DrawClippedText(canvas, row.ValueText, textRect, valuePaint, dpi)
            DrawKindPill(canvas, ctx, row.KindName, kindRect, If(row.IsEditable, accent, mutedText), dpi)
            ' The read-only pill spans from 60 DIP to 4 DIP left of the kind pill, which is 56 DIP
            ' wide; read-only value text ends 64 DIP left of the kind pill, so a 4 DIP gap remains
            ' before this pill.
            If Not row.IsEditable Then
                Dim readOnlyRect As New SKRect(kindRect.Left - DRAVOLIOPropertyGridTokens.ToPx(60.0F, dpi), kindRect.Top,
                                               kindRect.Left - DRAVOLIOPropertyGridTokens.ToPx(4.0F, dpi), kindRect.Bottom)
                DrawKindPill(canvas, ctx, "read-only", readOnlyRect, mutedText, dpi)
            End If
        End Sub

        Private Shared Sub DrawBooleanValue(canvas As SKCanvas, ctx As JalriRexContext, row As DRAVOLIOPropertyGridRenderRow,
                                            valueRect As SKRect, mutedText As SKColor, accent As SKColor, dpi As Single)
            ' Switch is 42 by 20 DIP, 8 DIP (CellInsetDip) from the cell's right edge and centered
            ' on the cell's vertical middle.
            Dim switchWidth As Single = DRAVOLIOPropertyGridTokens.ToPx(42.0F, dpi)
            Dim switchHeight As Single = DRAVOLIOPropertyGridTokens.ToPx(20.0F, dpi)
            Dim switchRect As New SKRect(valueRect.Right - switchWidth - DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.CellInsetDip, dpi), valueRect.MidY - switchHeight * 0.5F,
                                         valueRect.Right - DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.CellInsetDip, dpi), valueRect.MidY + switchHeight * 0.5F)
            ' Only the text "True" in any letter case counts as on; empty or any other text shows
            ' as off.
            Dim enabled As Boolean = String.Equals(row.ValueText, "True", StringComparison.OrdinalIgnoreCase)
            Using trackPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill},
                thumbPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                ' The track takes the accent only when the value is on and the row is editable;
                ' read-only rows always get the muted track.
                trackPaint.Color = If(enabled AndAlso row.IsEditable, accent.WithAlpha(88), mutedText.WithAlpha(42))
                canvas.DrawRoundRect(switchRect, switchHeight * 0.5F, switchHeight * 0.5F, trackPaint)

                ' Thumb is 4 DIP smaller than the track height with a 2 DIP margin; at DPI 1 with
                ' the track spanning R-50 to R-8, an on thumb starts at R-26 and an off thumb at
                ' R-48.
                Dim thumbSize As Single = switchHeight - DRAVOLIOPropertyGridTokens.ToPx(4.0F, dpi)
                Dim thumbX As Single = If(enabled, switchRect.Right - thumbSize - DRAVOLIOPropertyGridTokens.ToPx(2.0F, dpi), switchRect.Left + DRAVOLIOPropertyGridTokens.ToPx(2.0F, dpi))
                thumbPaint.Color = If(row.IsEditable, accent.WithAlpha(210), mutedText.WithAlpha(150))
                canvas.DrawOval(New SKRect(thumbX, switchRect.MidY - thumbSize * 0.5F, thumbX + thumbSize, switchRect.MidY + thumbSize * 0.5F), thumbPaint)
            End Using

            ' The On/Off label ends 8 DIP left of the switch; with no typography a null paint is
            ' passed and DrawClippedText draws nothing.
            Dim textRect As New SKRect(valueRect.Left, valueRect.Top, switchRect.Left - DRAVOLIOPropertyGridTokens.ToPx(8.0F, dpi), valueRect.Bottom)
            DrawClippedText(canvas, If(enabled, "On", "Off"), textRect,
                            If(ctx.Typography IsNot Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, mutedText), Nothing), dpi)
        End Sub

        Private Shared Sub DrawKindPill(canvas As SKCanvas, ctx As JalriRexContext, text As String, rect As SKRect, color As SKColor, dpi As Single)
            ' Rects of 4 pixels or less in either side are skipped, so narrow cells lose the pill
            ' and its text together.
            If rect.Width <= 4.0F OrElse rect.Height <= 4.0F Then Return
            Using fillPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color.WithAlpha(28)}
                ' Radius of half the height makes fully rounded ends; the fill is the pill color
                ' at alpha 28 and the text uses alpha 180.
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, fillPaint)
            End Using

            Dim paint As SKPaint = If(ctx.Typography IsNot Nothing, ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, color.WithAlpha(180)), Nothing)
            If paint IsNot Nothing Then DrawClippedText(canvas, NormalizeKindText(text), rect, paint, dpi)
        End Sub

        Private Shared Function NormalizeKindText(value As String) As String
            ' Four known kind names map to short labels; any other name is just lower-cased, and
            ' null becomes an empty label.
            Select Case If(value, String.Empty)
                Case "BooleanValue"
                    Return "bool"
                Case "DateTimeText"
                    Return "date"
                Case "EnumValue"
                    Return "enum"
                Case "ObjectText"
                    Return "object"
                Case Else
                    Return (If(value, String.Empty)).ToLowerInvariant()
            End Select
        End Function

        Private Shared Sub DrawClippedText(canvas As SKCanvas, text As String, rect As SKRect, paint As SKPaint, dpi As Single)
            If canvas Is Nothing OrElse paint Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            Dim value As String = If(text, String.Empty)
            ' Baseline is the larger of 18 DIP and half the height plus 5 DIP; at DPI 1 a 29 px
            ' row gives max(18, 19.5) = 19.5 and a 20 px rect gives 18.
            Dim baseline As Single = rect.Top + Math.Max(DRAVOLIOPropertyGridTokens.ToPx(18.0F, dpi), rect.Height / 2.0F + DRAVOLIOPropertyGridTokens.ToPx(5.0F, dpi))
            ' Each call saves, clips to its own rect and restores, so text never spills into a
            ' neighboring cell and the grid clip set by Draw stays intact.
            canvas.Save()
            canvas.ClipRect(rect, SKClipOperation.Intersect, False)
            DRAVOLIOShapedText.Draw(canvas, value, rect.Left + DRAVOLIOPropertyGridTokens.ToPx(DRAVOLIOPropertyGridTokens.CellInsetDip, dpi), baseline, paint)
            canvas.Restore()
        End Sub

        Private Shared Function ResolveFrameTheme(ctx As JalriRexContext) As IMASFrameSurfaceTheme
            ' A null context or theme yields Nothing, which callers answer with their own fallback
            ' colors.
            Return If(ctx Is Nothing OrElse ctx.Theme Is Nothing, Nothing, ctx.Theme.Families().FrameSurface)
        End Function

        Private Shared Function ResolvePrimaryText(ctx As JalriRexContext) As SKColor
            ' The text and accent resolvers below all accept a null context and return a fixed
            ' color when the relevant theme is missing.
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText, New SKColor(38, 46, 60, 255))
        End Function

        Private Shared Function ResolveMutedText(ctx As JalriRexContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.MutedText, New SKColor(88, 98, 114, 255))
        End Function

        Private Shared Function ResolveAccent(ctx As JalriRexContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing, ctx.BrandTheme.BrandPrimary, New SKColor(70, 128, 220, 255))
        End Function
    End Class
End Namespace
