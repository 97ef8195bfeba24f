' Paints a chart control onto a SkiaSharp canvas from a render plan whose primitives already carry
' pixel coordinates. Draw is the single entry point: it checks its inputs, opens the architecture
' render scope, and paints the rounded surface and title. It then paints either an empty-state
' message or the kind-specific routine chosen by plan.ChartKind. Line and bar charts also get a
' grid scaffold in the caller-supplied plot rectangle, while the other kinds paint straight from
' their primitives. Colors come from the theme objects on the JalriRex context, with fixed
' fallback colors whenever a theme part is missing.
Imports SkiaSharp

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Draws the UI-assigned visual render plan for DRAVOLIOChart. It has no data
    ''' access; it only paints the pre-resolved visual plan inside the
    ''' already-measured bounds.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartRenderer

        ''' <summary>
        ''' Resolves and draws the UI-assigned chart visual plan. The
        ''' <paramref name="contract"/> is the resolved active architecture
        ''' contract; this opens the chart render scope and verifies this
        ''' branch may paint into the chart layers.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas,
                        ctx As Theming.JalriRexContext,
                        boundsPx As SKRect,
                        plotRectPx As SKRect,
                        plan As Visualization.DRAVOLIOChartRenderPlan,
                        contract As Architecture.DRAVOLIOResolvedComponentContract)
            ' A missing canvas or context silently skips the frame, while a missing contract is
            ' treated as a caller error and throws.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' Bounds of one pixel or less in either direction draw nothing, not even the surface.
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            ' The scope is created and checked before the first paint call, so nothing reaches the
            ' canvas unless this chain returns normally.
            Architecture.DRAVOLIOArchitectureRuntime _
                .CreateRenderScopeForComponent(Of Components.DRAVOLIOChart)(NameOf(DRAVOLIOChartRenderer), contract,
                                               Architecture.DRAVOLIORenderLayer.Surface,
                                               Architecture.DRAVOLIORenderLayer.Border) _
                .RequireAnyLayer(Architecture.DRAVOLIORenderLayer.Surface,
                                 Architecture.DRAVOLIORenderLayer.Border)

            ' This sanitized dpi is what every helper receives. The surface rect is derived from
            ' the bounds here, but the plot rect is used exactly as the caller passed it.
            Dim dpi = General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim surfaceRect = DRAVOLIOChartControlTokens.ResolveSurfaceRect(boundsPx, dpi)

            ' Surface and title are painted for every frame that passes the guards, including the
            ' empty state, so the control keeps its frame when data is missing.
            DrawSurface(canvas, ctx, surfaceRect, dpi)
            If plan IsNot Nothing AndAlso plan.Definition IsNot Nothing Then
                DrawTitle(canvas, ctx, surfaceRect, plan.Definition.Title, dpi)
            Else
                DrawTitle(canvas, ctx, surfaceRect, "Chart", dpi)
            End If

            ' A null plan, or one not flagged ready, shows the empty-state message in the plot
            ' area instead of primitives.
            If plan Is Nothing OrElse Not plan.ReadyForDashboardChart Then
                DrawEmptyState(canvas, ctx, plotRectPx, dpi)
                Return
            End If

            ' Only Line and Bar draw the grid and axes first, so their primitives paint over the
            ' scaffold. Sparkline, Pie, Donut and Kpi paint without it, and an unrecognised kind
            ' falls back to the empty-state message.
            Select Case plan.ChartKind
                Case Visualization.DRAVOLIOChartKind.Line
                    DrawScaffold(canvas, ctx, plotRectPx, dpi, drawAxis:=True)
                    DrawLineOrSparkline(canvas, ctx, plan, dpi, sparkline:=False)
                Case Visualization.DRAVOLIOChartKind.Sparkline
                    DrawLineOrSparkline(canvas, ctx, plan, dpi, sparkline:=True)
                Case Visualization.DRAVOLIOChartKind.Bar
                    DrawScaffold(canvas, ctx, plotRectPx, dpi, drawAxis:=True)
                    DrawBars(canvas, ctx, plan, dpi)
                Case Visualization.DRAVOLIOChartKind.Pie
                    DrawPie(canvas, ctx, plan, dpi, donut:=False)
                Case Visualization.DRAVOLIOChartKind.Donut
                    DrawPie(canvas, ctx, plan, dpi, donut:=True)
                Case Visualization.DRAVOLIOChartKind.Kpi
                    DrawKpi(canvas, ctx, plan, plotRectPx, dpi)
                Case Else
                    DrawEmptyState(canvas, ctx, plotRectPx, dpi)
            End Select
        End Sub

        Private Shared Sub DrawSurface(canvas As SKCanvas,
                                       ctx As Theming.JalriRexContext,
                                       rect As SKRect,
                                       dpi As Single)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' Without a frame theme, all three colors fall back to fixed light values; with one,
            ' all three come from it.
            Dim familyTheme = ResolveFrameTheme(ctx)
            Dim top = If(familyTheme IsNot Nothing, familyTheme.SurfaceTop, New SKColor(248, 250, 252))
            Dim bot = If(familyTheme IsNot Nothing, familyTheme.SurfaceBot, New SKColor(235, 240, 248))
            Dim border = If(familyTheme IsNot Nothing, familyTheme.BorderHairline, New SKColor(190, 200, 214, 160))
            ' The corner radius is 16 DIP scaled to pixels and never drops below 1 px.
            Dim radius = Math.Max(1.0F, DRAVOLIOChartControlTokens.ToPx(DRAVOLIOChartControlTokens.SurfaceRadiusDip, dpi))
            ' The snapped rect feeds both the gradient endpoints and the shapes, so the gradient
            ' spans exactly the painted height.
            Dim r = General.PixelSnap.SnapRectHalf(rect)

            ' The gradient runs vertically from the top color at the rect's top edge to the bottom
            ' color at its bottom edge; Clamp holds the end colors beyond that span.
            Using grad = SKShader.CreateLinearGradient(
                                New SKPoint(r.Left, r.Top),
                                New SKPoint(r.Left, r.Bottom),
                                New SKColor() {top, bot},
                                Nothing,
                                SKShaderTileMode.Clamp)
                Using fill = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = grad
                }
                    ' The border width is max(1, dpi) pixels, taken from dpi directly rather than
                    ' through a DIP token.
                    Using ring = New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .Color = border,
                        .StrokeWidth = Math.Max(1.0F, dpi)
                    }
                        ' The fill is drawn before the ring so the border stroke stays on top of
                        ' the gradient's edge.
                        canvas.DrawRoundRect(r, radius, radius, fill)
                        canvas.DrawRoundRect(r, radius, radius, ring)
                    End Using
                End Using
            End Using
        End Sub

        Private Shared Sub DrawTitle(canvas As SKCanvas,
                                     ctx As Theming.JalriRexContext,
                                     surfaceRect As SKRect,
                                     title As String,
                                     dpi As Single)
            ' Without typography no text can be drawn, so the title is skipped; the surface is
            ' already on the canvas.
            If ctx.Typography Is Nothing Then Return

            Dim text = (If(title, String.Empty)).Trim()
            ' Whitespace-only titles trim to empty and are replaced, so the title band is never
            ' blank.
            If text.Length = 0 Then text = "Chart"
            Dim paint = ctx.Typography.GetPaint(Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title, ResolvePrimaryText(ctx))
            If paint Is Nothing Then Return

            Dim x = surfaceRect.Left + DRAVOLIOChartControlTokens.ToPx(DRAVOLIOChartControlTokens.ContentInsetDip, dpi)
            ' The baseline sits 23 DIP below the surface top, inside the 44 DIP that
            ' ResolvePlotRect reserves above the plot. The x position matches the plot's left
            ' content inset.
            Dim baseline = surfaceRect.Top + DRAVOLIOChartControlTokens.ToPx(23.0F, dpi)
            TextRendering.DRAVOLIOShapedText.Draw(canvas, text, x, baseline, paint)
        End Sub

        Private Shared Sub DrawEmptyState(canvas As SKCanvas,
                        ctx As Theming.JalriRexContext,
                        plotRect As SKRect,
                        dpi As Single)
            If ctx.Typography Is Nothing OrElse plotRect.Width <= 1.0F OrElse plotRect.Height <= 1.0F Then Return

            Dim paint = ctx.Typography.GetPaint(Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolveMutedText(ctx))
            If paint Is Nothing Then Return

            Const msg As String = "No chart data"
            Dim width = TextRendering.DRAVOLIOShapedText.MeasureWidth(msg, paint)
            ' Centers the text horizontally; when the text is wider than the plot, the offset
            ' clamps to 0 and the text starts at the left edge. Example: plot width 320 and text
            ' width 100 give x = Left + 110.
            Dim x = plotRect.Left + Math.Max(0.0F, (plotRect.Width - width) / 2.0F)
            ' The baseline, not the middle of the text, sits on the plot's vertical center, so the
            ' glyphs rise above that line.
            Dim baseline = plotRect.Top + (plotRect.Height / 2.0F)
            TextRendering.DRAVOLIOShapedText.Draw(canvas, msg, x, baseline, paint)
        End Sub

        ''' <summary>
        ''' Both callers in Draw pass drawAxis as True, so the axis lines are drawn whenever a
        ''' scaffold is.
        ''' </summary>
        Private Shared Sub DrawScaffold(canvas As SKCanvas,
                        ctx As Theming.JalriRexContext,
                        plotRect As SKRect,
                        dpi As Single,
                        drawAxis As Boolean)
            If plotRect.Width <= 1.0F OrElse plotRect.Height <= 1.0F Then Return

            Dim theme = ResolveFrameTheme(ctx)
            Dim grid = If(theme IsNot Nothing, theme.SeparatorHairline, New SKColor(174, 184, 198, 120))
            Dim axis = If(theme IsNot Nothing, theme.BorderHairline, New SKColor(160, 170, 184, 180))
            ' The line width is max(1, dpi) pixels, matching the surface border.
            Dim line = Math.Max(1.0F, dpi)

            ' Antialiasing is off so the hairlines land on whole pixel rows instead of blurring
            ' across two. The grid color goes through WithAlpha with 110, while the axis color is
            ' used as resolved.
            Using gridPaint = New SKPaint() With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Stroke,
                .Color = Values.ColorMath.WithAlpha(grid, 110),
                .StrokeWidth = line
            }
                Using axisPaint = New SKPaint() With {
                    .IsAntialias = False,
                    .Style = SKPaintStyle.Stroke,
                    .Color = axis,
                    .StrokeWidth = line
                }
                    ' GridLineCount lines split the plot height into GridLineCount + 1 equal
                    ' bands, so no grid line falls on the top or bottom edge.
                    For i = 1 To DRAVOLIOChartControlTokens.GridLineCount
                        Dim y = plotRect.Top + ((plotRect.Height / (DRAVOLIOChartControlTokens.GridLineCount + 1)) * i)
                        ' Rounding and then adding 0.5 centers a 1 px stroke on a pixel row.
                        ' Example: top 48 and height 134 give a band of 26.8; for i = 1, y = 74.8,
                        ' which rounds to 75 and is drawn at 75.5.
                        y = CSng(Math.Round(y)) + 0.5F
                        canvas.DrawLine(plotRect.Left, y, plotRect.Right, y, gridPaint)
                    Next

                    If drawAxis Then
                        ' The axis lines follow the plot's bottom and left edges without snapping.
                        canvas.DrawLine(plotRect.Left, plotRect.Bottom, plotRect.Right, plotRect.Bottom, axisPaint)
                        canvas.DrawLine(plotRect.Left, plotRect.Top, plotRect.Left, plotRect.Bottom, axisPaint)
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Each Bar primitive becomes a rounded rectangle at its own pixel position; primitives of
        ''' other kinds are skipped.
        ''' </summary>
        Private Shared Sub DrawBars(canvas As SKCanvas,
                        ctx As Theming.JalriRexContext,
                        plan As Visualization.DRAVOLIOChartRenderPlan,
                        dpi As Single)
            ' barIndex counts only bar primitives, so colors step through the series palette bar
            ' by bar even when other primitives are interleaved.
            Dim barIndex = 0
            For Each primitive In plan.Primitives
                If primitive.Kind <> Visualization.DRAVOLIOChartVisualPrimitiveKind.Bar Then Continue For
                ' The rect spans X to X+Width and Y to Y+Height of the primitive, converted from
                ' Double to Single.
                Dim rect = New SKRect(CSng(primitive.X), CSng(primitive.Y), CSng(primitive.X + primitive.Width), CSng(primitive.Y + primitive.Height))
                Dim radius = Math.Max(1.0F, DRAVOLIOChartControlTokens.ToPx(DRAVOLIOChartControlTokens.BarRadiusDip, dpi))
                Using paint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = ResolveSeriesColor(ctx, barIndex)
                }
                    canvas.DrawRoundRect(General.PixelSnap.SnapRectHalf(rect), radius, radius, paint)
                End Using
                barIndex += 1
            Next
        End Sub

        Private Shared Sub DrawLineOrSparkline(canvas As SKCanvas,
                                               ctx As Theming.JalriRexContext,
                                               plan As Visualization.DRAVOLIOChartRenderPlan,
                                               dpi As Single,
                                               sparkline As Boolean)
            ' Sparklines use the thinner 1.6 DIP stroke. The stroke never falls below 1 px, so a
            ' computed 0.8 px is raised to 1.
            Dim strokeDip = If(sparkline, DRAVOLIOChartControlTokens.SparklineStrokeDip, DRAVOLIOChartControlTokens.LineStrokeDip)
            Dim stroke = Math.Max(1.0F, DRAVOLIOChartControlTokens.ToPx(strokeDip, dpi))
            ' The point radius is scaled but not clamped.
            Dim pointRadius = DRAVOLIOChartControlTokens.ToPx(DRAVOLIOChartControlTokens.SeriesPointRadiusDip, dpi)
            Dim primitives = plan.Primitives
            ' The whole line uses series color 0, so the stroke and the points share one color.
            Dim strokeColor = ResolveSeriesColor(ctx, 0)

            Using linePaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .Color = strokeColor,
                .StrokeWidth = stroke,
                .StrokeCap = SKStrokeCap.Round
            }
                Using pointPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = strokeColor
                }
                    ' Both segment kinds are drawn whichever flag was passed; the flag only picks
                    ' the stroke width and whether points follow.
                    For Each primitive In primitives
                        If primitive.Kind = Visualization.DRAVOLIOChartVisualPrimitiveKind.LineSegment OrElse
                           primitive.Kind = Visualization.DRAVOLIOChartVisualPrimitiveKind.SparklineSegment Then
                            canvas.DrawLine(CSng(primitive.X), CSng(primitive.Y), CSng(primitive.X2), CSng(primitive.Y2), linePaint)
                        End If
                    Next

                    ' Points are painted in a second pass so every dot sits on top of all
                    ' segments; sparklines get no points.
                    If Not sparkline Then
                        For Each primitive In primitives
                            If primitive.Kind = Visualization.DRAVOLIOChartVisualPrimitiveKind.LinePoint Then
                                canvas.DrawCircle(CSng(primitive.X), CSng(primitive.Y), pointRadius, pointPaint)
                            End If
                        Next
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Each slice primitive carries its own center, radii and angles and is painted in plan
        ''' order. Skia angles are in degrees, measured clockwise from the positive x axis.
        ''' </summary>
        Private Shared Sub DrawPie(canvas As SKCanvas,
                                   ctx As Theming.JalriRexContext,
                                   plan As Visualization.DRAVOLIOChartRenderPlan,
                                   dpi As Single,
                                   donut As Boolean)
            Dim sliceIndex = 0
            For Each primitive In plan.Primitives
                ' Only the slice kind that matches the donut flag is drawn; the other slice kind
                ' and all non-slice primitives are skipped.
                If donut AndAlso primitive.Kind <> Visualization.DRAVOLIOChartVisualPrimitiveKind.DonutSlice Then Continue For
                If Not donut AndAlso primitive.Kind <> Visualization.DRAVOLIOChartVisualPrimitiveKind.PieSlice Then Continue For

                Dim centerX = CSng(primitive.X)
                Dim centerY = CSng(primitive.Y)
                ' The outer radius is held at 1 or more, so the bounds never collapse to a point.
                Dim outerRadius = CSng(Math.Max(1.0, primitive.OuterRadius))
                Dim bounds = New SKRect(centerX - outerRadius, centerY - outerRadius, centerX + outerRadius, centerY + outerRadius)
                ' sliceIndex counts only drawn slices, so slice colors follow the palette in
                ' order.
                Dim color = ResolveSeriesColor(ctx, sliceIndex)
                If donut Then
                    Dim innerRadius = CSng(Math.Max(0.0, primitive.InnerRadius))
                    ' A donut slice is one thick stroked arc centered between the radii. Example:
                    ' outer 80 and inner 50 give a ring width of 30 and a ring radius of 65, so
                    ' the stroke covers 50 to 80. If the inner radius reaches the outer, the width
                    ' is held at 1.
                    Dim ringWidth = Math.Max(1.0F, outerRadius - innerRadius)
                    Dim ringRadius = innerRadius + (ringWidth / 2.0F)
                    Dim ringBounds = New SKRect(centerX - ringRadius, centerY - ringRadius, centerX + ringRadius, centerY + ringRadius)
                    Using paint = New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .Color = color,
                        .StrokeWidth = ringWidth,
                        .StrokeCap = SKStrokeCap.Butt
                    }
                        ' Butt caps end the stroke exactly at the start and end angles, so
                        ' neighbouring slices meet without overlapping.
                        canvas.DrawArc(ringBounds, CSng(primitive.StartAngleDegrees), CSng(primitive.SweepAngleDegrees), False, paint)
                    End Using
                Else
                    Using path = New SKPath()
                        Using paint = New SKPaint() With {
                            .IsAntialias = True,
                            .Style = SKPaintStyle.Fill,
                            .Color = color
                        }
                            ' The wedge starts at the center. ArcTo without forceMoveTo adds a
                            ' line out to the arc's start, and Close adds the line back to the
                            ' center.
                            path.MoveTo(centerX, centerY)
                            path.ArcTo(bounds, CSng(primitive.StartAngleDegrees), CSng(primitive.SweepAngleDegrees), False)
                            path.Close()
                            canvas.DrawPath(path, paint)
                        End Using
                    End Using
                End If
                sliceIndex += 1
            Next
        End Sub

        ''' <summary>
        ''' Shows a KPI as three centered lines around the plot's vertical middle: the label 18 DIP
        ''' above it, the value 8 DIP below it and the trend 30 DIP below it.
        ''' </summary>
        Private Shared Sub DrawKpi(canvas As SKCanvas,
                                   ctx As Theming.JalriRexContext,
                                   plan As Visualization.DRAVOLIOChartRenderPlan,
                                   plotRect As SKRect,
                                   dpi As Single)
            If ctx.Typography Is Nothing Then Return

            Dim primitives = plan.Primitives
            ' Only the first KpiValue primitive is used; without one, nothing is drawn.
            Dim label = primitives.FirstOrDefault(Function(item) item.Kind = Visualization.DRAVOLIOChartVisualPrimitiveKind.KpiValue)
            If label Is Nothing Then Return

            Dim labelPaint = ctx.Typography.GetPaint(Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolveMutedText(ctx))
            Dim valuePaint = ctx.Typography.GetPaint(Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title, ResolveSeriesColor(ctx, 0))
            Dim trendPaint = ctx.Typography.GetPaint(Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolvePrimaryText(ctx))
            ' All three paints must exist before any text is drawn, so a missing Small style also
            ' hides the label and value.
            If labelPaint Is Nothing OrElse valuePaint Is Nothing OrElse trendPaint Is Nothing Then Return

            Dim labelText = If(label.Label, String.Empty)
            ' The value text comes from FormatValue; for example, 1234.567 shows as 1234.57 and 3
            ' shows as 3.
            Dim valueText = FormatValue(label.Value)
            Dim labelWidth = TextRendering.DRAVOLIOShapedText.MeasureWidth(labelText, labelPaint)
            Dim valueWidth = TextRendering.DRAVOLIOShapedText.MeasureWidth(valueText, valuePaint)
            Dim labelX = plotRect.Left + Math.Max(0.0F, (plotRect.Width - labelWidth) / 2.0F)
            Dim valueX = plotRect.Left + Math.Max(0.0F, (plotRect.Width - valueWidth) / 2.0F)
            Dim valueY = plotRect.Top + (plotRect.Height / 2.0F)
            TextRendering.DRAVOLIOShapedText.Draw(canvas, labelText, labelX, valueY - DRAVOLIOChartControlTokens.ToPx(18.0F, dpi), labelPaint)
            TextRendering.DRAVOLIOShapedText.Draw(canvas, valueText, valueX, valueY + DRAVOLIOChartControlTokens.ToPx(8.0F, dpi), valuePaint)

            Dim trend = primitives.FirstOrDefault(Function(item) item.Kind = Visualization.DRAVOLIOChartVisualPrimitiveKind.KpiTrend)
            ' A missing trend still leaves the label and value drawn.
            If trend Is Nothing Then Return
            ' Non-negative deltas get an explicit plus sign, while negative ones already carry a
            ' minus from formatting. Examples: 2.5 becomes +2.5, 0 becomes +0 and -1.25 stays
            ' -1.25.
            Dim deltaText = If(trend.Value >= 0.0, "+", String.Empty) & FormatValue(trend.Value)
            Dim deltaWidth = TextRendering.DRAVOLIOShapedText.MeasureWidth(deltaText, trendPaint)
            Dim deltaX = plotRect.Left + Math.Max(0.0F, (plotRect.Width - deltaWidth) / 2.0F)
            TextRendering.DRAVOLIOShapedText.Draw(canvas, deltaText, deltaX, valueY + DRAVOLIOChartControlTokens.ToPx(30.0F, dpi), trendPaint)
        End Sub

        ''' <summary>
        ''' Returns Nothing when the context or its theme is absent, which makes DrawSurface and
        ''' DrawScaffold use their fixed colors.
        ''' </summary>
        Private Shared Function ResolveFrameTheme(ctx As Theming.JalriRexContext) As Theming.IMASFrameSurfaceTheme
            Return If(ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing, Theming.DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface, Nothing)
        End Function

        ''' <summary>
        ''' Falls back to fixed dark text colors when no text color theme is set; ResolveMutedText
        ''' below follows the same rule.
        ''' </summary>
        Private Shared Function ResolvePrimaryText(ctx As Theming.JalriRexContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText, New SKColor(38, 46, 60))
        End Function

        Private Shared Function ResolveMutedText(ctx As Theming.JalriRexContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.MutedText, New SKColor(88, 98, 114))
        End Function

        ''' <summary>
        ''' Picks one of six colors, from the brand theme when present and otherwise from a fixed
        ''' palette, cycling by index. The palette array is rebuilt on every call.
        ''' </summary>
        Private Shared Function ResolveSeriesColor(ctx As Theming.JalriRexContext, index As Integer) As SKColor
            Dim brand = If(ctx IsNot Nothing, ctx.BrandTheme, Nothing)
            Dim palette = If(brand IsNot Nothing,
                             New SKColor() {brand.BrandPrimary, brand.BrandSecondary, brand.BrandHighlight, brand.BrandPrimaryStrong, brand.BrandSecondarySoft, brand.BrandSilver},
                             New SKColor() {New SKColor(70, 128, 220), New SKColor(65, 180, 155), New SKColor(245, 165, 65), New SKColor(145, 105, 220), New SKColor(220, 95, 110), New SKColor(100, 110, 125)})
            ' Mod keeps the index within the palette, and Abs handles negatives: index 7 gives 1,
            ' and index -7 gives Abs(-1) = 1.
            Dim i = Math.Abs(index Mod palette.Length)
            Dim color = palette(i)
            ' A fully transparent brand entry is replaced by the fixed blue, so a series never
            ' paints invisibly.
            Return If(color.Alpha = 0, New SKColor(70, 128, 220), color)
        End Function

        ''' <summary>
        ''' The invariant culture keeps '.' as the decimal separator; the pattern shows at most two
        ''' decimals and drops trailing zeros.
        ''' </summary>
        Private Shared Function FormatValue(value As Double) As String
            Return value.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
