' Paints a tooltip panel, its pointer arrow and its wrapped text onto a Skia canvas. All geometry,
' text lines and opacity come from the DRAVOLIOTooltip owner, and colours come from the theme
' context. Render validates the inputs and sizes the corner radius. It then resolves each colour,
' treating a theme colour with zero alpha as unset and substituting a built-in default. The arrow,
' panel and text are drawn in that order. Two paints are reused across every draw call, so each
' step resets the paint properties it relies on; Dispose releases both paints.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.General      ' PixelSnap
Imports JalriRex.Theming      ' ThemeContext, ITooltipTheme
Imports JalriRex.Values       ' Typography

Namespace JalriRex.Controls
    Friend NotInheritable Class TooltipRenderer
        Implements IDisposable

        ''' <summary>
        ''' This paint is shared by the panel gradient and the arrow fill; its shader and colour are
        ''' overwritten on each use.
        ''' </summary>
        Private ReadOnly _fillPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        Private ReadOnly _strokePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeJoin = SKStrokeJoin.Round,
            .StrokeCap = SKStrokeCap.Round
        }

        Private _disposed As Boolean

        ''' <summary>
        ''' Drawing nothing is the outcome for any missing input, hidden owner, blank text, a panel
        ''' or text rect of 1 px or less, or opacity at or below 0.001. The method returns silently
        ''' after Dispose as well.
        ''' </summary>
        Public Sub Render(canvas As SKCanvas, ctx As JalriRex.Theming.ThemeContext, dpi As Single, owner As DRAVOLIOTooltip)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing Then Return
            If Not owner.Visible OrElse Not owner.HasVisibleTooltip Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            Dim bodyText = owner.GetVisibleTooltipText()
            If String.IsNullOrWhiteSpace(bodyText) Then Return

            Dim panelRect = owner.GetVisiblePanelRectPx(ctx)
            If panelRect.IsEmpty OrElse panelRect.Width <= 1.0F OrElse panelRect.Height <= 1.0F Then Return

            Dim textRect = owner.GetVisibleTextRectPx(ctx)
            If textRect.IsEmpty OrElse textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Return

            Dim opacity = Clamp01(owner.GetVisibleOpacity())
            If opacity <= 0.001F Then Return

            ' After snapping, the corner radius starts at 34% of the shorter side and is then
            ' bounded to between 8 and 14 px scaled by dpi. Example at dpi 1: a 200 x 30 panel
            ' gives 10.2, which is kept. At dpi 1.5 the same panel's 10.2 rises to the 12 px
            ' minimum.
            panelRect = PixelSnap.SnapRectHalf(panelRect)

            Dim cornerRadius = PixelSnap.SafeRadius(Math.Min(panelRect.Width, panelRect.Height) * 0.34F)
            cornerRadius = Math.Max(8.0F * dpi, Math.Min(cornerRadius, 14.0F * dpi))

            Dim tooltipTheme = ctx.TooltipTheme
            Dim surface = If(tooltipTheme Is Nothing, Nothing, tooltipTheme.Surface)

            Dim surfaceTop = ResolveSurfaceTop(surface)
            Dim surfaceBottom = ResolveSurfaceBottom(surface)
            Dim borderOuter = ResolveBorderOuter(surface)
            Dim borderInner = ResolveBorderInner(surface)
            ' The arrow fill falls back to the resolved bottom surface colour and the arrow stroke
            ' to the outer border, so an unthemed arrow matches the panel edge it touches.
            Dim arrowFill = ResolveArrowFill(surface, surfaceBottom)
            Dim arrowStroke = ResolveArrowStroke(surface, borderOuter)

            ' The arrow is drawn before the panel because its base lies 0.5 px inside the panel
            ' edge. The panel fill and border painted afterwards cover that seam.
            DrawArrow(canvas, ctx, owner, panelRect, opacity, arrowFill, arrowStroke)
            DrawPanel(canvas, panelRect, cornerRadius, opacity, surfaceTop, surfaceBottom, borderOuter, borderInner)
            DrawWrappedText(canvas, ctx, dpi, owner, tooltipTheme, textRect, opacity)
        End Sub

        Private Sub DrawPanel(canvas As SKCanvas,
                              panelRect As SKRect,
                              radius As Single,
                              opacity As Single,
                              topColor As SKColor,
                              bottomColor As SKColor,
                              outerBorder As SKColor,
                              innerBorder As SKColor)

            If canvas Is Nothing Then Return

            ' The vertical gradient runs from the top colour at the panel's top edge to the bottom
            ' colour at its bottom edge. Both colours already carry the tooltip opacity.
            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(panelRect.Left, panelRect.Top),
                New SKPoint(panelRect.Left, panelRect.Bottom),
                New SKColor() {
                    ScaleAlpha(topColor, opacity),
                    ScaleAlpha(bottomColor, opacity)
                },
                Nothing,
                SKShaderTileMode.Clamp)

                _fillPaint.Shader = shader
                ' The shared paint may still hold the arrow's reduced-alpha colour. Skia modulates
                ' a shader by the paint's alpha, so an opaque white colour leaves the gradient
                ' unchanged.
                _fillPaint.Color = SKColors.White
                canvas.DrawRoundRect(panelRect, radius, radius, _fillPaint)
                ' Clearing the shader before the Using block disposes it keeps the shared paint
                ' from holding a disposed shader.
                _fillPaint.Shader = Nothing
            End Using

            _strokePaint.StrokeWidth = 1.0F
            _strokePaint.Color = ScaleAlpha(outerBorder, opacity)
            canvas.DrawRoundRect(panelRect, radius, radius, _strokePaint)

            ' The inner highlight is a second 1 px stroke, inset by 1 px with its radius reduced
            ' by 1 (never below 1). It is drawn at 65% of the tooltip opacity. Example: an inner
            ' alpha of 22 at full opacity becomes 14.
            Dim insetRect = panelRect
            insetRect.Inflate(-1.0F, -1.0F)

            If insetRect.Width > 1.0F AndAlso insetRect.Height > 1.0F Then
                _strokePaint.StrokeWidth = 1.0F
                _strokePaint.Color = ScaleAlpha(innerBorder, opacity * 0.65F)
                canvas.DrawRoundRect(insetRect,
                                     Math.Max(1.0F, radius - 1.0F),
                                     Math.Max(1.0F, radius - 1.0F),
                                     _strokePaint)
            End If
        End Sub

        Private Sub DrawArrow(canvas As SKCanvas,
                              ctx As JalriRex.Theming.ThemeContext,
                              owner As DRAVOLIOTooltip,
                              panelRect As SKRect,
                              opacity As Single,
                              arrowFill As SKColor,
                              arrowStroke As SKColor)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing Then Return

            Dim placement = owner.GetVisiblePlacement()
            Dim anchorPx = owner.GetVisibleAnchorPx(ctx)
            Dim arrowHalfBase = owner.GetArrowSizePx(ctx)
            ' The arrow depth is 90% of the half-base but at least 4 px. Example: a half-base of 6
            ' gives a depth of 5.4, and a half-base of 3 gives 4.
            Dim arrowDepth = Math.Max(4.0F, arrowHalfBase * 0.9F)

            Using path = BuildArrowPath(placement, panelRect, anchorPx, arrowHalfBase, arrowDepth)
                If path Is Nothing Then Return

                _fillPaint.Shader = Nothing
                _fillPaint.Color = ScaleAlpha(arrowFill, opacity)
                _strokePaint.Color = ScaleAlpha(arrowStroke, opacity)
                _strokePaint.StrokeWidth = 1.0F

                canvas.DrawPath(path, _fillPaint)
                canvas.DrawPath(path, _strokePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Builds a closed arrow on the panel side facing the anchor. Top placement puts the arrow
        ''' on the bottom edge pointing down, Bottom puts it on the top edge, Right on the left
        ''' edge, and any other placement on the right edge. Each side is a quadratic curve whose
        ''' control point sits on the arrow's centre line at 55% of the depth, giving concave flanks
        ''' that meet at the tip. The anchor coordinate is clamped to 12 px inside the panel ends.
        ''' Example: an anchor X of 5 on a panel whose left edge is at 20 places the arrow at X 32.
        ''' </summary>
        Private Shared Function BuildArrowPath(placement As DRAVOLIOTooltip.TooltipPlacement,
                                               panelRect As SKRect,
                                               anchorPx As SKPoint,
                                               arrowHalfBase As Single,
                                               arrowDepth As Single) As SKPath

            Dim path As New SKPath()

            Select Case placement
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    Dim bottom = panelRect.Bottom - 0.5F
                    Dim arrowX = Clamp(anchorPx.X, panelRect.Left + 12.0F, panelRect.Right - 12.0F)
                    path.MoveTo(arrowX - arrowHalfBase, bottom)
                    path.QuadTo(arrowX, bottom + (arrowDepth * 0.55F), arrowX, bottom + arrowDepth)
                    path.QuadTo(arrowX, bottom + (arrowDepth * 0.55F), arrowX + arrowHalfBase, bottom)

                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    Dim top = panelRect.Top + 0.5F
                    Dim arrowX = Clamp(anchorPx.X, panelRect.Left + 12.0F, panelRect.Right - 12.0F)
                    path.MoveTo(arrowX - arrowHalfBase, top)
                    path.QuadTo(arrowX, top - (arrowDepth * 0.55F), arrowX, top - arrowDepth)
                    path.QuadTo(arrowX, top - (arrowDepth * 0.55F), arrowX + arrowHalfBase, top)

                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    Dim left = panelRect.Left + 0.5F
                    Dim arrowY = Clamp(anchorPx.Y, panelRect.Top + 12.0F, panelRect.Bottom - 12.0F)
                    path.MoveTo(left, arrowY - arrowHalfBase)
                    path.QuadTo(left - (arrowDepth * 0.55F), arrowY, left - arrowDepth, arrowY)
                    path.QuadTo(left - (arrowDepth * 0.55F), arrowY, left, arrowY + arrowHalfBase)

                Case Else
                    Dim right = panelRect.Right - 0.5F
                    Dim arrowY = Clamp(anchorPx.Y, panelRect.Top + 12.0F, panelRect.Bottom - 12.0F)
                    path.MoveTo(right, arrowY - arrowHalfBase)
                    path.QuadTo(right + (arrowDepth * 0.55F), arrowY, right + arrowDepth, arrowY)
                    path.QuadTo(right + (arrowDepth * 0.55F), arrowY, right, arrowY + arrowHalfBase)
            End Select

            path.Close()
            Return path
        End Function

        Private Sub DrawWrappedText(canvas As SKCanvas,
                                    ctx As JalriRex.Theming.ThemeContext,
                                    dpi As Single,
                                    owner As DRAVOLIOTooltip,
                                    tooltipTheme As JalriRex.Theming.ITooltipTheme,
                                    textRect As SKRect,
                                    opacity As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing Then Return
            If ctx.Typography Is Nothing Then Return

            ' Skia reports the ascent as a negative value, so subtracting it puts the first
            ' baseline one ascent below the text rect's top.
            Dim lines = owner.GetVisibleWrappedLines(ctx, dpi)
            If lines Is Nothing OrElse lines.Count = 0 Then Return

            Dim lineHeight = owner.GetVisibleLineHeightPx(ctx)
            If lineHeight <= 0.0F Then Return

            Dim textColor = ResolveTextColor(tooltipTheme)
            textColor = ScaleAlpha(textColor, opacity)

            Dim paint = ctx.Typography.GetPaint(JalriRex.Values.Typography.TextStyle.Small, textColor)
            If paint Is Nothing Then Return

            Dim baseline = textRect.Top - paint.FontMetrics.Ascent

            ' Empty lines draw nothing but still advance the baseline, which preserves blank rows.
            ' The loop stops once the baseline passes the bottom by more than one line height.
            ' Example: top 0, bottom 40, line height 16 and ascent -12 give baselines 12, 28 and
            ' 44. After the third line the baseline reaches 60, which exceeds 56, so drawing
            ' stops.
            For i = 0 To lines.Count - 1
                Dim lineText = lines(i)
                If lineText.Length > 0 Then
                    canvas.DrawText(lineText, textRect.Left, baseline, paint)
                End If

                baseline += lineHeight

                If baseline > textRect.Bottom + lineHeight Then
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Each resolver treats a zero-alpha theme colour as missing and returns a fixed fallback.
        ''' The bottom surface colour tries SurfaceBot first and then SurfaceMid.
        ''' </summary>
        Private Shared Function ResolveSurfaceTop(surface As JalriRex.Theming.TooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing AndAlso surface.SurfaceTop.Alpha > 0 Then
                Return surface.SurfaceTop
            End If
            Return New SKColor(38, 38, 42, 242)
        End Function

        Private Shared Function ResolveSurfaceBottom(surface As JalriRex.Theming.TooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing AndAlso surface.SurfaceBot.Alpha > 0 Then
                Return surface.SurfaceBot
            End If
            If surface IsNot Nothing AndAlso surface.SurfaceMid.Alpha > 0 Then
                Return surface.SurfaceMid
            End If
            Return New SKColor(22, 22, 26, 246)
        End Function

        Private Shared Function ResolveBorderOuter(surface As JalriRex.Theming.TooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing AndAlso surface.BorderOuter.Alpha > 0 Then
                Return surface.BorderOuter
            End If
            Return New SKColor(255, 255, 255, 48)
        End Function

        Private Shared Function ResolveBorderInner(surface As JalriRex.Theming.TooltipSurfaceTheme) As SKColor
            If surface IsNot Nothing AndAlso surface.BorderInner.Alpha > 0 Then
                Return surface.BorderInner
            End If
            Return New SKColor(255, 255, 255, 22)
        End Function

        Private Shared Function ResolveArrowFill(surface As JalriRex.Theming.TooltipSurfaceTheme,
                                                 fallback As SKColor) As SKColor
            If surface IsNot Nothing AndAlso surface.ArrowFill.Alpha > 0 Then
                Return surface.ArrowFill
            End If
            Return fallback
        End Function

        Private Shared Function ResolveArrowStroke(surface As JalriRex.Theming.TooltipSurfaceTheme,
                                                   fallback As SKColor) As SKColor
            If surface IsNot Nothing AndAlso surface.ArrowStroke.Alpha > 0 Then
                Return surface.ArrowStroke
            End If
            Return fallback
        End Function

        Private Shared Function ResolveTextColor(tooltipTheme As JalriRex.Theming.ITooltipTheme) As SKColor
            If tooltipTheme IsNot Nothing AndAlso
               tooltipTheme.Text IsNot Nothing AndAlso
               tooltipTheme.Text.Text.Alpha > 0 Then

                Return tooltipTheme.Text.Text
            End If

            Return New SKColor(255, 255, 255, 245)
        End Function

        ''' <summary>
        ''' Multiplies the colour's alpha by the clamped factor, converting with CInt, and keeps the
        ''' RGB channels. Example: alpha 242 at factor 0.5 becomes 121, and a NaN factor yields
        ''' alpha 0.
        ''' </summary>
        Private Shared Function ScaleAlpha(c As SKColor, factor As Single) As SKColor
            factor = Clamp01(factor)
            Dim a = CInt(c.Alpha * factor)
            a = Math.Max(0, Math.Min(255, a))
            Return c.WithAlpha(CByte(a))
        End Function

        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        Private Shared Function Clamp(v As Single, minV As Single, maxV As Single) As Single
            If v < minV Then Return minV
            If v > maxV Then Return maxV
            Return v
        End Function

        ''' <summary>
        ''' Repeated calls do nothing. Each paint is disposed in its own Try, so a failure on the
        ''' first paint still lets the second be released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _fillPaint.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _strokePaint.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class
End Namespace
