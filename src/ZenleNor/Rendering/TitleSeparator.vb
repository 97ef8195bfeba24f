' Draws a dialog title with an optional emboss and an optional horizontal divider that fades in
' and out at its ends, plus a plain solid separator line. Both drawing methods share one stroke
' paint owned by the instance. Each call resets the paint's width and color, and the gradient path
' clears its shader afterwards. After Dispose the paint is released and both methods return
' without drawing.
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.TextRendering
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend NotInheritable Class TitleSeparator
        Implements IDisposable

        ''' <summary>
        ''' Both drawing methods share this paint and change it on every call, so calls on one
        ''' instance must not overlap.
        ''' </summary>
        Private ReadOnly _stroke As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round
        }

        Private _disposed As Boolean

        Friend Sub DrawTitleWithSeparator(canvas As SKCanvas,
                                          ctx As JalriRexContext,
                                          bounds As SKRect,
                                          dpi As Single,
                                          titleText As String,
                                          textColor As SKColor,
                                          dividerColor As SKColor,
                                          Optional drawDivider As Boolean = True)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return
            End If

            dpi = PixelSnap.SafeDpi(dpi)

            Dim normalized As String = DRAVOLIOTitleTypographyPolicy.NormalizeTitleText(titleText)
            If normalized.Length = 0 Then
                normalized = " "
            End If

            ' The resolved paint is disposed when this block ends; a null paint ends the call with
            ' nothing drawn.
            Using textPaint As SKPaint = DRAVOLIOTitleTypographyPolicy.ResolveTitlePaint(ctx, textColor)
                If textPaint Is Nothing Then Return

                Dim sidePadding As Single = Math.Max(TitleTokens.RendererHorizontalPadMinDip * dpi, TitleTokens.RendererHorizontalPadPreferredDip * dpi)
                Dim leftX As Single = bounds.Left + sidePadding
                Dim rightX As Single = bounds.Right - sidePadding

                Dim glyphLeftOverhangEstimate As Single = TitleTokens.RendererTextShiftDip * dpi
                ' Both sides reserve the same amount: the side padding plus the overhang estimate.
                ' With a bounds 200 wide and 14 reserved per side, FitTitleText gets 172 to fit
                ' into, and never less than 1.
                Dim safeTextLeft As Single = sidePadding + glyphLeftOverhangEstimate
                Dim safeTextRight As Single = sidePadding + glyphLeftOverhangEstimate

                Dim availableWidth As Single = Math.Max(1.0F, bounds.Width - safeTextLeft - safeTextRight)
                normalized = DRAVOLIOTitleTypographyPolicy.FitTitleText(normalized, availableWidth, textPaint)
                If normalized.Length = 0 Then
                    normalized = " "
                End If

                Dim textWidth As Single = DRAVOLIOShapedText.MeasureWidth(normalized, textPaint)
                Dim rtl As Boolean = DRAVOLIOTitleTypographyPolicy.ResolveTextIsRtl(normalized)
                Dim textX As Single = DRAVOLIOTitleTypographyPolicy.ResolveTitleTextX(
                    bounds,
                    textWidth,
                    safeTextLeft,
                    safeTextRight,
                    rtl
                )

                Dim baselineY As Single = DRAVOLIOTitleTypographyPolicy.ResolveBaselineY(ctx, bounds, textPaint)

                ' If both the divider and text colors are fully transparent, the derived alpha is
                ' 0 and no emboss is drawn.
                Dim embossBaseAlpha As Byte = DeriveEmbossAlpha(dividerColor, textColor)
                If embossBaseAlpha > 0 Then
                    Dim embossOffset As Single = Math.Max(TitleTokens.RendererEmbossOffsetDip * dpi, 0.75F)

                    Dim highlight As SKColor = ColorMath.WithAlpha(
                        ColorMath.Mix(textColor, SKColors.White, TitleTokens.RendererEmbossHighlightMixT),
                        embossBaseAlpha
                    )

                    Dim shadow As SKColor = ColorMath.WithAlpha(
                        ColorMath.Mix(SKColors.Black, textColor, TitleTokens.RendererEmbossShadowMixT),
                        embossBaseAlpha
                    )

                    ' The highlight copy is drawn above the baseline and the shadow copy below it
                    ' by the same offset. The original color is then restored, so the main text
                    ' drawn next covers both copies in the caller's color.
                    Dim originalColor As SKColor = textPaint.Color
                    textPaint.Color = highlight
                    DRAVOLIOShapedText.Draw(canvas, normalized, textX, baselineY - embossOffset, textPaint)
                    textPaint.Color = shadow
                    DRAVOLIOShapedText.Draw(canvas, normalized, textX, baselineY + embossOffset, textPaint)
                    textPaint.Color = originalColor
                End If

                DRAVOLIOShapedText.Draw(canvas, normalized, textX, baselineY, textPaint)

                If Not drawDivider Then Return

                Dim separatorWidth As Single = Math.Max(TitleTokens.DividerStrokePreferredDip * dpi, TitleTokens.DividerStrokeMinPx)
                ' The divider sits at the baseline plus an offset of at least 13, but never lower
                ' than the bottom minus an inset of at least 2. That value is snapped to the
                ' nearest half pixel and then lowered by half the stroke width. Example: a
                ' baseline of 20.3 plus 13 gives 33.3, under a limit of 38; doubled it is 66.6,
                ' rounded 67, halved 33.5, and with a 1-wide stroke the line lands at 34.
                Dim separatorY As Single = CSng(Math.Round(CDbl(Math.Min(baselineY + Math.Max(TitleTokens.DividerBaselineOffsetDip * dpi, 13.0F), bounds.Bottom - Math.Max(TitleTokens.DividerBottomInsetDip * dpi, 2.0F)) * 2.0F)) / 2.0) + (0.5F * separatorWidth)
                Dim baseDividerColor As SKColor = dividerColor
                Dim baseAlpha As Integer = baseDividerColor.Alpha
                ' A fully transparent divider color falls back to the token alpha instead of
                ' drawing nothing, and the result is clamped to 0 through 255 before the byte
                ' conversion.
                If baseAlpha = 0 Then baseAlpha = TitleTokens.DividerFallbackAlpha
                baseAlpha = Math.Max(0, Math.Min(255, baseAlpha))

                _stroke.StrokeWidth = separatorWidth

                Dim startX As Single = leftX
                Dim endX As Single = rightX
                ' A line no longer than the minimum width is skipped, although the title has
                ' already been drawn.
                If endX <= startX + (TitleTokens.DividerMinLineWidthDip * dpi) Then Return

                Dim fadeWidth As Single = Math.Max(TitleTokens.DividerFadeDip * dpi, 18.0F)
                Dim totalWidth As Single = endX - startX
                ' When the line is no longer than the fade width times the threshold ratio, the
                ' fade becomes a share of the line length instead of at least 18.
                If totalWidth <= fadeWidth * TitleTokens.DividerShortLineThresholdRatio Then
                    fadeWidth = totalWidth * TitleTokens.DividerShortLineFadeRatio
                End If

                ' The fade is taken as a fraction of the line and clamped to the token ratios. The
                ' four stops run transparent, full, full, transparent, so a 300-wide line with an
                ' 18 fade gives 0.06 before clamping.
                Dim fadeStops As Single =
                    Math.Max(TitleTokens.DividerFadeMinRatio, Math.Min(TitleTokens.DividerFadeMaxRatio, fadeWidth / Math.Max(1.0F, totalWidth)))

                Dim fadeStart As SKColor = ColorMath.WithAlpha(baseDividerColor, 0.0F)
                Dim fadeFull As SKColor = ColorMath.WithAlpha(baseDividerColor, CByte(baseAlpha))

                Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(startX, separatorY),
                    New SKPoint(endX, separatorY),
                    New SKColor() {
                        fadeStart,
                        fadeFull,
                        fadeFull,
                        fadeStart
                    },
                    New Single() {
                        0.0F,
                        fadeStops,
                        1.0F - fadeStops,
                        1.0F
                    },
                    SKShaderTileMode.Clamp
                )

                    ' The shader supplies the colors, and opaque white keeps the paint's own alpha
                    ' from dimming them. The shader is detached before the Using disposes it, so
                    ' the shared paint never holds a disposed shader.
                    _stroke.Color = SKColors.White
                    _stroke.Shader = shader
                    canvas.DrawLine(startX, separatorY, endX, separatorY, _stroke)
                    _stroke.Shader = Nothing
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws one solid line across the full width at the vertical middle of the bounds, with no
        ''' fade and no context needed. The stroke has no shader here because the title method
        ''' clears it after use.
        ''' </summary>
        Friend Sub DrawSeparator(canvas As SKCanvas, bounds As SKRect, dpi As Single, dividerColor As SKColor)
            If _disposed OrElse canvas Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            Dim separatorWidth As Single = Math.Max(TitleTokens.DividerStrokePreferredDip * dpi, TitleTokens.DividerStrokeMinPx)
            Dim separatorY As Single = bounds.MidY

            _stroke.StrokeWidth = separatorWidth
            _stroke.Color = dividerColor

            canvas.DrawLine(
                bounds.Left, separatorY,
                bounds.Right, separatorY,
                _stroke
            )
        End Sub

        ''' <summary>
        ''' Uses the divider alpha, or the text alpha when the divider is transparent, then scales
        ''' it and clamps it to the token range.
        ''' </summary>
        Private Shared Function DeriveEmbossAlpha(divider As SKColor, text As SKColor) As Byte
            Dim alpha As Integer = divider.Alpha
            If alpha <= 0 Then alpha = text.Alpha
            If alpha <= 0 Then Return 0

            alpha = CInt(Math.Round(alpha * TitleTokens.EmbossAlphaScale))
            alpha = Math.Max(TitleTokens.EmbossAlphaMin, Math.Min(TitleTokens.EmbossAlphaMax, alpha))

            Return CByte(alpha)
        End Function

        ''' <summary>
        ''' A second call returns early, so the paint is disposed only once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _stroke.Dispose()
        End Sub
    End Class

End Namespace
