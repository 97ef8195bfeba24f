' Draws a visible tooltip onto a Skia canvas, using geometry, text and opacity supplied by the
' owning control. Render returns early unless the owner is visible and yields non-blank text,
' usable panel and text rectangles, and an opacity above 0.001. It then resolves theme colours
' with built-in fallbacks, draws the arrow, and draws the panel through the surface-material
' gateway or the local gradient fallback. Wrapped text is drawn last. The instance owns two paints
' that every draw step reuses, so each step sets the shader, colour and stroke width it depends
' on.
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Controls
    Friend NotInheritable Class TooltipRenderer
        Implements IDisposable

        ''' <summary>
        ''' Shared fill paint for the gradient panel body and the solid arrow fill. DrawPanel
        ''' detaches its shader after the gradient draw, and DrawArrow clears it again before
        ''' filling.
        ''' </summary>
        Private ReadOnly _fillPaint As SKPaint
        ''' <summary>
        ''' Shared stroke paint with round joins and caps, used for both panel borders and the arrow
        ''' outline.
        ''' </summary>
        Private ReadOnly _strokePaint As SKPaint
        ''' <summary>
        ''' Set once by Dispose. Render checks it so that disposed paints are not used.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
            _fillPaint = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
            _strokePaint = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round}
        End Sub

        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single, owner As DRAVOLIOTooltip)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing OrElse Not owner.Visible OrElse Not owner.HasVisibleTooltip Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            Dim visibleText = owner.GetVisibleTooltipText()
            If String.IsNullOrWhiteSpace(visibleText) Then Return

            Dim panelRect As SKRect = owner.GetVisiblePanelRectPx(ctx)
            ' A rectangle of 1 px or less in either direction counts as nothing to draw.
            If panelRect.IsEmpty OrElse panelRect.Width <= 1.0F OrElse panelRect.Height <= 1.0F Then Return

            Dim textRect As SKRect = owner.GetVisibleTextRectPx(ctx)
            If textRect.IsEmpty OrElse textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Return

            Dim opacity As Single = Clamp01(owner.GetVisibleOpacity())
            ' Opacity is clamped to 0..1 first, so NaN becomes 0 and returns here. Any value this
            ' low would round every alpha (at most 255 × 0.001 = 0.255) to 0 anyway.
            If opacity <= 0.001F Then Return

            ' Snapping happens after validation and before the radius is computed, so the radius,
            ' arrow and panel all use the snapped rectangle. The text rectangle stays unsnapped.
            panelRect = PixelSnap.SnapRectHalf(panelRect)

            Dim radius As Single = PixelSnap.SafeRadius(DRAVOLIOTooltipVisualPolicy.ResolvePanelRadiusPx(panelRect, dpi))
            Dim theme As IMASTooltipTheme = ctx.TooltipTheme
            Dim surface As DRAVOLIOTooltipSurfaceTheme = Nothing
            If theme IsNot Nothing Then
                surface = theme.Surface
            End If

            Dim panelTop As SKColor = ResolveSurfaceTop(surface)
            Dim panelBottom As SKColor = ResolveSurfaceBottom(surface)
            Dim borderOuter As SKColor = ResolveBorderOuter(surface)
            Dim borderInner As SKColor = ResolveBorderInner(surface)
            ' Arrow colours default to the panel's bottom colour and its outer border colour.
            Dim arrowFill As SKColor = ResolveArrowFill(surface, panelBottom)
            Dim arrowStroke As SKColor = ResolveArrowStroke(surface, borderOuter)

            ' The arrow is drawn before the panel. Its base sits 0.5 px inside the panel edge, so
            ' the panel painted next covers the join between them.
            DrawArrow(canvas, ctx, owner, panelRect, opacity, arrowFill, arrowStroke)

            ' When the gateway draws the material surface it returns True and the local gradient
            ' panel is skipped. Otherwise DrawPanel paints the same rectangle with the resolved
            ' colours.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawFloatingTooltipSurface(
                canvas, ctx, panelRect, owner.SurfaceMaterial, dpi, radius, opacity, 4, 3, DRAVOLIOSurfaceFrameStrength.Level3) Then
                DrawPanel(canvas, panelRect, radius, opacity, panelTop, panelBottom, borderOuter, borderInner)
            End If
            ' Text is drawn last so it sits above both arrow and panel.
            DrawWrappedText(canvas, ctx, dpi, owner, theme, textRect, opacity)
        End Sub

        ''' <summary>
        ''' Paints a vertical gradient body plus two 1 px borders, all scaled by opacity. The inner
        ''' border is inset by 1 px, its alpha is reduced further to 65%, and its radius is one
        ''' pixel smaller but at least 1.
        ''' </summary>
        Private Sub DrawPanel(canvas As SKCanvas,
                              panelRect As SKRect,
                              radius As Single,
                              opacity As Single,
                              topColor As SKColor,
                              bottomColor As SKColor,
                              outerBorder As SKColor,
                              innerBorder As SKColor)
            If canvas Is Nothing Then Return

            Using fillShader = SKShader.CreateLinearGradient(
                New SKPoint(panelRect.Left, panelRect.Top),
                New SKPoint(panelRect.Left, panelRect.Bottom),
                New SKColor() {
                    ScaleAlpha(topColor, opacity),
                    ScaleAlpha(bottomColor, opacity)
                },
                CType(Nothing, Single()),
                SKShaderTileMode.Clamp
            )

                _fillPaint.Shader = fillShader
                ' With a shader set, Skia still multiplies by the paint colour's alpha, so opaque
                ' white leaves the gradient colours unchanged.
                _fillPaint.Color = SKColors.White
                canvas.DrawRoundRect(panelRect, radius, radius, _fillPaint)
                ' The shader is detached before the Using block disposes it, so the shared paint
                ' never keeps a disposed shader.
                _fillPaint.Shader = Nothing
            End Using

            _strokePaint.StrokeWidth = 1.0F
            _strokePaint.Color = ScaleAlpha(outerBorder, opacity)
            canvas.DrawRoundRect(panelRect, radius, radius, _strokePaint)

            Dim insetRect As SKRect = panelRect
            insetRect.Inflate(-1.0F, -1.0F)
            ' The inset shrinks each dimension by 2, so the inner border is skipped when the panel
            ' is 3 px or smaller in either direction.
            If insetRect.Width > 1.0F AndAlso insetRect.Height > 1.0F Then
                _strokePaint.StrokeWidth = 1.0F
                _strokePaint.Color = ScaleAlpha(innerBorder, opacity * 0.65F)
                canvas.DrawRoundRect(insetRect, Math.Max(1.0F, radius - 1.0F), Math.Max(1.0F, radius - 1.0F), _strokePaint)
            End If
        End Sub

        ''' <summary>
        ''' Builds the arrow from the owner's placement, anchor and arrow size, then fills it and
        ''' strokes it with the shared paints.
        ''' </summary>
        Private Sub DrawArrow(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              owner As DRAVOLIOTooltip,
                              panelRect As SKRect,
                              opacity As Single,
                              arrowFill As SKColor,
                              arrowStroke As SKColor)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing Then Return

            Dim placement As DRAVOLIOTooltip.TooltipPlacement = owner.GetVisiblePlacement()
            Dim anchorPx As SKPoint = owner.GetVisibleAnchorPx(ctx)
            Dim arrowBaseHalf As Single = owner.GetArrowSizePx(ctx)
            ' Depth is 90% of the half-base but never below 4 px: a half-base of 7 gives 6.3, and
            ' a half-base of 3 gives 4.
            Dim arrowDepth As Single = Math.Max(4.0F, arrowBaseHalf * 0.9F)

            Using arrowPath = BuildArrowPath(placement, panelRect, anchorPx, arrowBaseHalf, arrowDepth)
                If arrowPath Is Nothing Then Return

                ' Clears any shader left on the shared fill paint so the arrow gets a flat colour.
                _fillPaint.Shader = Nothing
                _fillPaint.Color = ScaleAlpha(arrowFill, opacity)
                _strokePaint.Color = ScaleAlpha(arrowStroke, opacity)
                _strokePaint.StrokeWidth = 1.0F
                canvas.DrawPath(arrowPath, _fillPaint)
                canvas.DrawPath(arrowPath, _strokePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Top puts the arrow on the panel's bottom edge pointing down. Bottom uses the top edge
        ''' pointing up, Right uses the left edge pointing left, and every other placement uses the
        ''' right edge pointing right. Each arrow is two quadratic curves running from the base
        ''' corners to the tip, with the control point on the axis at 55% of the depth, which makes
        ''' the sides concave.
        ''' </summary>
        Private Shared Function BuildArrowPath(placement As DRAVOLIOTooltip.TooltipPlacement,
                                               panelRect As SKRect,
                                               anchorPx As SKPoint,
                                               arrowHalfBase As Single,
                                               arrowDepth As Single) As SKPath
            Dim path As New SKPath()

            Select Case placement
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    Dim baseY As Single = panelRect.Bottom - 0.5F
                    ' The tip is kept 12 px inside the panel's ends: on a panel spanning 0..100,
                    ' an anchor at x = 5 puts the arrow at x = 12.
                    Dim arrowX As Single = Clamp(anchorPx.X, panelRect.Left + 12.0F, panelRect.Right - 12.0F)
                    path.MoveTo(arrowX - arrowHalfBase, baseY)
                    ' With depth 6.3 the control point lies 3.465 px below the base and the tip
                    ' 6.3 px below it.
                    path.QuadTo(arrowX, baseY + (arrowDepth * 0.55F), arrowX, baseY + arrowDepth)
                    path.QuadTo(arrowX, baseY + (arrowDepth * 0.55F), arrowX + arrowHalfBase, baseY)
                    path.Close()

                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    Dim baseY As Single = panelRect.Top + 0.5F
                    Dim arrowX As Single = Clamp(anchorPx.X, panelRect.Left + 12.0F, panelRect.Right - 12.0F)
                    path.MoveTo(arrowX - arrowHalfBase, baseY)
                    path.QuadTo(arrowX, baseY - (arrowDepth * 0.55F), arrowX, baseY - arrowDepth)
                    path.QuadTo(arrowX, baseY - (arrowDepth * 0.55F), arrowX + arrowHalfBase, baseY)
                    path.Close()

                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    Dim baseX As Single = panelRect.Left + 0.5F
                    Dim arrowY As Single = Clamp(anchorPx.Y, panelRect.Top + 12.0F, panelRect.Bottom - 12.0F)
                    path.MoveTo(baseX, arrowY - arrowHalfBase)
                    path.QuadTo(baseX - (arrowDepth * 0.55F), arrowY, baseX - arrowDepth, arrowY)
                    path.QuadTo(baseX - (arrowDepth * 0.55F), arrowY, baseX, arrowY + arrowHalfBase)
                    path.Close()

                ' Covers every placement other than Top, Bottom and Right.
                Case Else
                    Dim baseX As Single = panelRect.Right - 0.5F
                    Dim arrowY As Single = Clamp(anchorPx.Y, panelRect.Top + 12.0F, panelRect.Bottom - 12.0F)
                    path.MoveTo(baseX, arrowY - arrowHalfBase)
                    path.QuadTo(baseX + (arrowDepth * 0.55F), arrowY, baseX + arrowDepth, arrowY)
                    path.QuadTo(baseX + (arrowDepth * 0.55F), arrowY, baseX, arrowY + arrowHalfBase)
                    path.Close()
            End Select

            Return path
        End Function

        ''' <summary>
        ''' Draws the owner's wrapped lines in the Small text style, one line height apart. Lines
        ''' are left-aligned, unless any line contains right-to-left text, in which case every line
        ''' is right-aligned using its measured width.
        ''' </summary>
        Private Sub DrawWrappedText(canvas As SKCanvas,
                                    ctx As JalriRexContext,
                                    dpi As Single,
                                    owner As DRAVOLIOTooltip,
                                    tooltipTheme As IMASTooltipTheme,
                                    textRect As SKRect,
                                    opacity As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing OrElse ctx.Typography Is Nothing Then Return

            Dim lines As List(Of String) = owner.GetVisibleWrappedLines(ctx, dpi)
            If lines Is Nothing OrElse lines.Count = 0 Then Return

            Dim lineHeight As Single = owner.GetVisibleLineHeightPx(ctx)
            If lineHeight <= 0.0F Then Return

            Dim textColor As SKColor = DRAVOLIOTooltipVisualPolicy.ResolveTextColor(tooltipTheme)
            textColor = ScaleAlpha(textColor, opacity)

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, textColor)
            If paint Is Nothing Then Return

            ' Skia reports ascent as a negative offset above the baseline, so subtracting it puts
            ' the first baseline where glyph tops meet textRect.Top.
            Dim firstBaselineY As Single = textRect.Top - paint.FontMetrics.Ascent
            Dim isRtlText As Boolean = DRAVOLIOTooltipVisualPolicy.ResolveTextIsRtl(lines)
            For index As Integer = 0 To lines.Count - 1
                Dim line As String = lines(index)
                ' Empty lines draw nothing but still advance the baseline, so blank lines remain
                ' as vertical gaps.
                If line.Length > 0 Then
                    Dim drawX As Single = textRect.Left
                    If isRtlText Then
                        drawX = textRect.Right - DRAVOLIOShapedText.MeasureWidth(line, paint)
                    End If
                    DRAVOLIOShapedText.Draw(canvas, line, drawX, firstBaselineY, paint)
                End If
                firstBaselineY += lineHeight
                ' Drawing stops once the next baseline lies more than one line height below the
                ' rectangle. With top 0, ascent -10, line height 14 and bottom 30, baselines 10,
                ' 24 and 38 are drawn, and 52 ends the loop.
                If firstBaselineY > textRect.Bottom + lineHeight Then Exit For
            Next
        End Sub

        ''' <summary>
        ''' Each Resolve helper treats a zero-alpha theme colour as unset and falls back to a
        ''' built-in colour or the supplied fallback.
        ''' </summary>
        Private Shared Function ResolveSurfaceTop(surface As DRAVOLIOTooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing AndAlso surface.SurfaceTop.Alpha > 0 Then Return surface.SurfaceTop
            Return New SKColor(38, 38, 42, 242)
        End Function

        ''' <summary>
        ''' The bottom colour tries SurfaceBot, then SurfaceMid, then a darker default.
        ''' </summary>
        Private Shared Function ResolveSurfaceBottom(surface As DRAVOLIOTooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing AndAlso surface.SurfaceBot.Alpha > 0 Then Return surface.SurfaceBot
            If surface IsNot Nothing AndAlso surface.SurfaceMid.Alpha > 0 Then Return surface.SurfaceMid
            Return New SKColor(22, 22, 26, 246)
        End Function

        Private Shared Function ResolveBorderOuter(surface As DRAVOLIOTooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing AndAlso surface.BorderOuter.Alpha > 0 Then Return surface.BorderOuter
            Return New SKColor(255, 255, 255, 48)
        End Function

        Private Shared Function ResolveBorderInner(surface As DRAVOLIOTooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing AndAlso surface.BorderInner.Alpha > 0 Then Return surface.BorderInner
            Return New SKColor(255, 255, 255, 22)
        End Function

        Private Shared Function ResolveArrowFill(surface As DRAVOLIOTooltipSurfaceTheme, fallback As SKColor) As SKColor
            If surface IsNot Nothing AndAlso surface.ArrowFill.Alpha > 0 Then Return surface.ArrowFill
            Return fallback
        End Function

        Private Shared Function ResolveArrowStroke(surface As DRAVOLIOTooltipSurfaceTheme, fallback As SKColor) As SKColor
            If surface IsNot Nothing AndAlso surface.ArrowStroke.Alpha > 0 Then Return surface.ArrowStroke
            Return fallback
        End Function

        ''' <summary>
        ''' Falls back to white at alpha 245 when the theme text is missing or fully transparent.
        ''' </summary>
        Private Shared Function ResolveTextColor(tooltipTheme As IMASTooltipTheme) As SKColor
            If tooltipTheme IsNot Nothing AndAlso tooltipTheme.Text IsNot Nothing AndAlso tooltipTheme.Text.Text.Alpha > 0 Then
                Return tooltipTheme.Text.Text
            End If

            Return New SKColor(255, 255, 255, 245)
        End Function

        ''' <summary>
        ''' Multiplies alpha by the factor clamped to 0..1 and rounds the result. Alpha 200 at
        ''' opacity 0.5 gives 100, and a factor of 1 or more leaves it unchanged.
        ''' </summary>
        Private Shared Function ScaleAlpha(c As SKColor, factor As Single) As SKColor
            factor = Clamp01(factor)
            Dim scaledAlpha As Integer = CInt(c.Alpha * factor)
            scaledAlpha = Math.Max(0, Math.Min(255, scaledAlpha))
            Return c.WithAlpha(CByte(scaledAlpha))
        End Function

        Private Shared Function Clamp01(v As Single) As Single
            ' NaN and infinities map to 0, so an invalid opacity makes Render return instead of
            ' drawing a fully opaque tooltip.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' NaN passes through unchanged, because both comparisons are false for it.
        ''' </summary>
        Private Shared Function Clamp(v As Single, minV As Single, maxV As Single) As Single
            If v < minV Then Return minV
            If v > maxV Then Return maxV
            Return v
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Sets _disposed before releasing the paints, so repeated calls return at once and
            ' Render stops drawing. Each paint has its own Try, so a failure on the first still
            ' lets the second be released, and the exception goes to the silencer instead of
            ' propagating.
            If _disposed Then Return
            _disposed = True
            Try
                _fillPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "TooltipRenderer.Dispose.FillPaint",
                    NameOf(Dispose),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Tooltip\TooltipRenderer.vb",
                    445)
            End Try

            Try
                _strokePaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "TooltipRenderer.Dispose.StrokePaint",
                    NameOf(Dispose),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Tooltip\TooltipRenderer.vb",
                    453)
            End Try
        End Sub
    End Class
End Namespace
