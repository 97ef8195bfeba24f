' Paints the frame of a layered, per-pixel-alpha dialog onto a Skia canvas and returns the
' rectangle it occupies. Draw clears the canvas to transparent and clamps the DPI. It then insets
' the shell far enough that blur and offset stay inside the bitmap, and paints in a fixed
' back-to-front order: shadows, surface, borders, top highlight, title. Each later layer draws
' over the earlier ones, so reordering the calls changes the result. All sizes come from the
' options in logical units multiplied by DPI, except the fixed 2-pixel inner surface inset.
Imports SkiaSharp
Imports JalriRex.Theming

Namespace JalriRex.Application
    Friend NotInheritable Class DRAVOLIOLayeredDialogChrome
        Private Sub New()
        End Sub

        Public Shared Function Draw(canvas As SKCanvas,
                                    width As Integer,
                                    height As Integer,
                                    ctx As ThemeContext,
                                    Optional shellTitle As String = Nothing,
                                    Optional options As DRAVOLIOLayeredDialogChromeOptions = Nothing) As SKRect
            ' Each invalid input returns SKRect.Empty before anything is drawn, so the canvas is
            ' left untouched.
            If canvas Is Nothing Then Return SKRect.Empty
            If ctx Is Nothing Then Return SKRect.Empty
            If width <= 0 OrElse height <= 0 Then Return SKRect.Empty

            ' With no options given, the startup-dialog preset is used, so callers may omit them.
            Dim effectiveOptions = If(options, DRAVOLIOLayeredDialogChromeOptions.StartupDialog())
            Dim dpi = ResolveDpi(ctx)

            ' Clearing to transparent rather than a solid color leaves everything outside the
            ' shell fully see-through, and the soft shadow edges blend over whatever lies behind.
            canvas.Clear(SKColors.Transparent)

            Dim shellRect = ResolveShellRect(New SKRect(0, 0, CSng(width), CSng(height)), effectiveOptions, dpi)
            ' A window too small for the shadow margins collapses the shell to 1 pixel or less.
            ' The method then returns Empty with only the cleared canvas.
            If shellRect.Width <= 1.0F OrElse shellRect.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            ' The corner radius is floored at 1 pixel. A logical radius of 12 at DPI 1.5 gives 18.
            Dim radius = Math.Max(1.0F, effectiveOptions.CornerRadiusLogical * dpi)
            DrawCloseShadow(canvas, shellRect, radius, effectiveOptions, dpi)
            DrawSurface(canvas, shellRect, radius)
            DrawBorder(canvas, shellRect, radius, effectiveOptions, dpi)
            DrawTopHighlight(canvas, shellRect, radius, effectiveOptions, dpi)
            DrawSignature(canvas, shellRect, shellTitle, effectiveOptions, dpi)
            Return shellRect
        End Function

        Private Shared Function ResolveDpi(ctx As ThemeContext) As Single
            Dim dpi = 1.0F
            If ctx IsNot Nothing Then dpi = ctx.Dpi
            ' Zero, negative, NaN or infinite DPI falls back to 1.0. The result is then floored at
            ' 0.75, so a DPI of 0.5 becomes 0.75.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0F
            End If
            Return Math.Max(0.75F, dpi)
        End Function

        Private Shared Function ResolveShellRect(outerBounds As SKRect, opts As DRAVOLIOLayeredDialogChromeOptions, dpi As Single) As SKRect
            Dim padding = Math.Max(0.0F, opts.VisualPaddingLogical * dpi)
            ' The margin must hold the blurred shadow: 1.35 times the scaled blur, plus the scaled
            ' vertical offset, plus at least 2 pixels. For example, blur 16, offset 6 and padding
            ' 10 at DPI 1.5 give 32.4 + 9 + 3 = 44.4, which beats padding 15. A 400-pixel-wide
            ' window then yields a shell about 311.2 pixels wide.
            Dim softMargin = Math.Max(0.0F, opts.ShadowBlurLogical) * dpi * 1.35F +
                             Math.Abs(opts.ShadowOffsetYLogical * dpi) +
                             Math.Max(2.0F, 2.0F * dpi)
            Dim inset = Math.Max(padding, softMargin)
            Dim rect = outerBounds
            ' The inset is applied equally on all four sides, even though the shadow only falls
            ' downward.
            rect.Inflate(-inset, -inset)
            Return rect
        End Function

        Private Shared Sub DrawCloseShadow(canvas As SKCanvas,
                                           shellRect As SKRect,
                                           radius As Single,
                                           opts As DRAVOLIOLayeredDialogChromeOptions,
                                           dpi As Single)
            Dim shadowRect = shellRect
            ' The broad shadow is shifted down by the scaled offset. Its blur is floored at 0.5 so
            ' the mask filter always gets a positive value.
            shadowRect.Offset(0, opts.ShadowOffsetYLogical * dpi)
            Using shadowPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = New SKColor(18, 24, 32, opts.ShadowAlpha),
                .MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, Math.Max(0.5F, opts.ShadowBlurLogical * dpi))
            }
                canvas.DrawRoundRect(shadowRect, radius, radius, shadowPaint)
            End Using

            Dim contactRect = shellRect
            ' A second, separately configured shadow is drawn with its own offset, blur and alpha.
            ' Both shadows share one dark tint and differ only in those settings.
            contactRect.Offset(0, opts.ContactShadowOffsetYLogical * dpi)
            Using contactPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = New SKColor(18, 24, 32, opts.ContactShadowAlpha),
                .MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, Math.Max(0.5F, opts.ContactShadowBlurLogical * dpi))
            }
                canvas.DrawRoundRect(contactRect, radius, radius, contactPaint)
            End Using
        End Sub

        Private Shared Sub DrawSurface(canvas As SKCanvas, shellRect As SKRect, radius As Single)
            Dim colors = New SKColor() {
                New SKColor(248, 252, 255, 246),
                New SKColor(237, 244, 250, 238),
                New SKColor(229, 238, 246, 232)
            }
            ' The three stops run top to bottom, with the middle color at 55% of the height. Clamp
            ' mode keeps the end colors beyond the rect's edges.
            Dim positions = New Single() {0.0F, 0.55F, 1.0F}

            Using surfacePaint As New SKPaint() With {.IsAntialias = True}
                surfacePaint.Shader = SKShader.CreateLinearGradient(
                    New SKPoint(shellRect.Left, shellRect.Top),
                    New SKPoint(shellRect.Left, shellRect.Bottom),
                    colors,
                    positions,
                    SKShaderTileMode.Clamp)
                canvas.DrawRoundRect(shellRect, radius, radius, surfacePaint)
            End Using

            Dim innerRect = shellRect
            ' A faint white overlay inset by a fixed 2 pixels. Its radius shrinks by the same
            ' amount, floored at 1, so the inner curve stays concentric with the outer one.
            innerRect.Inflate(-2.0F, -2.0F)
            Using innerPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = New SKColor(255, 255, 255, 34)
            }
                canvas.DrawRoundRect(innerRect, Math.Max(1.0F, radius - 2.0F), Math.Max(1.0F, radius - 2.0F), innerPaint)
            End Using
        End Sub

        Private Shared Sub DrawBorder(canvas As SKCanvas,
                                      shellRect As SKRect,
                                      radius As Single,
                                      opts As DRAVOLIOLayeredDialogChromeOptions,
                                      dpi As Single)
            Using borderPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = New SKColor(68, 78, 92, opts.BorderAlpha)
            }
                canvas.DrawRoundRect(shellRect, radius, radius, borderPaint)
            End Using

            Dim innerBorderRect = shellRect
            Dim innerInset = Math.Max(1.0F, 1.0F * dpi)
            ' The light inner stroke is inset by its own width, so it sits just inside the dark
            ' outer stroke instead of overlapping it. Its radius shrinks to match.
            innerBorderRect.Inflate(-innerInset, -innerInset)
            Using innerBorderPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = New SKColor(255, 255, 255, opts.InnerBorderAlpha)
            }
                canvas.DrawRoundRect(innerBorderRect, Math.Max(1.0F, radius - innerInset), Math.Max(1.0F, radius - innerInset), innerBorderPaint)
            End Using
        End Sub

        Private Shared Sub DrawTopHighlight(canvas As SKCanvas,
                                            shellRect As SKRect,
                                            radius As Single,
                                            opts As DRAVOLIOLayeredDialogChromeOptions,
                                            dpi As Single)
            Dim highlightRect = shellRect
            ' The highlight covers the larger of 42 logical pixels or 28% of the shell height. At
            ' DPI 1 and a 300-pixel shell, 84 pixels is used.
            highlightRect.Bottom = shellRect.Top + Math.Max(42.0F * dpi, shellRect.Height * 0.28F)
            Dim highlightColors = New SKColor() {
                New SKColor(255, 255, 255, opts.TopHighlightAlpha),
                New SKColor(255, 255, 255, 0)
            }
            Using highlightPaint As New SKPaint() With {.IsAntialias = True}
                highlightPaint.Shader = SKShader.CreateLinearGradient(
                    New SKPoint(highlightRect.Left, highlightRect.Top),
                    New SKPoint(highlightRect.Left, highlightRect.Bottom),
                    highlightColors,
                    CType(Nothing, Single()),
                    SKShaderTileMode.Clamp)
                canvas.Save()
                ' Clipping to the anti-aliased rounded shell keeps the square highlight band out
                ' of the corners. Save and Restore limit the clip to this single draw.
                canvas.ClipRoundRect(New SKRoundRect(shellRect, radius, radius), SKClipOperation.Intersect, True)
                canvas.DrawRect(highlightRect, highlightPaint)
                canvas.Restore()
            End Using
        End Sub

        Private Shared Sub DrawSignature(canvas As SKCanvas,
                                         shellRect As SKRect,
                                         shellTitle As String,
                                         opts As DRAVOLIOLayeredDialogChromeOptions,
                                         dpi As Single)
            Dim title = If(shellTitle, String.Empty).Trim()
            ' A title that is null, empty or only whitespace draws nothing.
            If title.Length = 0 Then Return

            Using titlePaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = New SKColor(72, 84, 98, opts.SignatureAlpha),
                .TextSize = Math.Max(1.0F, opts.SignatureTextSizeLogical * dpi),
                .Typeface = SKTypeface.FromFamilyName("Segoe UI", SKFontStyle.Normal)
            }
                ' The title is placed at a fixed offset of 14 by 19 logical pixels, measured to
                ' the text baseline. It is not measured or clipped, so a long title can run past
                ' the shell edge.
                canvas.DrawText(title, shellRect.Left + 14.0F * dpi, shellRect.Top + 19.0F * dpi, titlePaint)
            End Using
        End Sub
    End Class
End Namespace
