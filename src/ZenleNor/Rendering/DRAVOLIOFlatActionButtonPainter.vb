' Paints a flat, rounded action button onto a Skia canvas with one shared Draw call, in a fixed
' back-to-front order: an optional offset shadow, the filled round rect, an inset stroke, then the
' glyph and an optional label. ResolveState turns the palette and the spec's Enabled, IsPressed,
' IsHover and Emphasized flags into fill, stroke, icon and text colors plus a shadow alpha, and
' Draw uses that result. DrawGlyphAndLabel lays out the icon in one of two ways: it fills the
' whole button in compact mode, or it sits in a top band with a centered single-line label
' beneath. DrawGlyph maps each glyph kind either to the shared icon painter or to the locally
' drawn flip glyph. No state is kept between calls, and every dip size is multiplied by the dpi
' returned from SafeDpi.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOFlatActionButtonPainter
        ''' <summary>
        ''' Private constructor: the class exposes only shared members and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Geometry comes only from spec.Rect and spec.Dpi. ctx is used only when it is handed on
        ''' to the label text drawing.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas,
                               ctx As Theming.JalriRexContext,
                               palette As DRAVOLIOFlatActionButtonPalette,
                               spec As DRAVOLIOFlatActionButtonSpec)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' A rect of 1 px or less in either direction draws nothing at all, shadow included.
            If spec.Rect.Width <= 1.0F OrElse spec.Rect.Height <= 1.0F Then Return

            Dim dpi = General.PixelSnap.SafeDpi(spec.Dpi)
            ' The shadow, fill, stroke, icon and label rects below are all derived from this
            ' snapped rect rather than from spec.Rect.
            Dim rect = General.PixelSnap.SnapRectHalf(spec.Rect)
            ' The corner radius is the larger of a dpi-scaled minimum and a fraction of the
            ' height, so it grows with taller buttons but never drops below that minimum. The
            ' result then passes through SafeRadius.
            Dim radius = Math.Max(DRAVOLIOFlatActionButtonTokens.RadiusMinDip * dpi, rect.Height * DRAVOLIOFlatActionButtonTokens.RadiusRatio)
            radius = General.PixelSnap.SafeRadius(radius)

            Dim state = ResolveState(palette, spec)

            ' The shadow is drawn only for an enabled, unpressed button whose resolved ShadowAlpha
            ' is above 0. It is painted before the fill, so the fill covers it except where it is
            ' shifted below.
            If spec.Enabled AndAlso Not spec.IsPressed AndAlso state.ShadowAlpha > 0 Then
                ' The shadow keeps the button's width and is shifted down on top and bottom by
                ' ShadowOffsetDip times dpi.
                Dim shadowRect = New SKRect(rect.Left, rect.Top + DRAVOLIOFlatActionButtonTokens.ShadowOffsetDip * dpi, rect.Right, rect.Bottom + DRAVOLIOFlatActionButtonTokens.ShadowOffsetDip * dpi)
                DRAVOLIOShadowPainter.DrawFlatRoundRectShadow(canvas, shadowRect, radius, SKColors.Black.WithAlpha(state.ShadowAlpha))
            End If

            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = state.Fill
                }
                canvas.DrawRoundRect(rect, radius, radius, fill)
            End Using

            Using stroke As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(0.8F, DRAVOLIOFlatActionButtonTokens.StrokeWidthDip * dpi),
                    .Color = state.Stroke
                }
                ' The outline is drawn on the rect inset by 0.5*dpi, with the corner radius
                ' reduced by the same amount and floored at 1 px, so the stroke's corners follow
                ' the inset shape.
                canvas.DrawRoundRect(General.PixelSnap.InsetAll(rect, 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), stroke)
            End Using

            ' Glyph and label are painted last so they sit above the fill and stroke.
            DrawGlyphAndLabel(canvas, ctx, rect, spec, state.Icon, state.Text, dpi)
        End Sub

        ''' <summary>
        ''' Starts from the Normal alpha tokens and overrides them in a fixed order. Emphasized sets
        ''' its own fill and stroke alpha first; then at most one of Disabled, Pressed or Hover
        ''' replaces them, in that priority. Emphasis therefore shows only when the button is
        ''' enabled, unpressed and unhovered, and a disabled button that is also pressed gets the
        ''' disabled colors.
        ''' </summary>
        Private Shared Function ResolveState(palette As DRAVOLIOFlatActionButtonPalette,
                                             spec As DRAVOLIOFlatActionButtonSpec) As DRAVOLIOFlatActionButtonResolvedState
            Dim fillAlpha As Byte = DRAVOLIOFlatActionButtonTokens.NormalFillAlpha
            Dim strokeAlpha As Byte = DRAVOLIOFlatActionButtonTokens.NormalStrokeAlpha
            Dim shadowAlpha As Byte = DRAVOLIOFlatActionButtonTokens.NormalShadowAlpha

            Dim iconColor = palette.Icon.WithAlpha(DRAVOLIOFlatActionButtonTokens.NormalIconAlpha)
            Dim textColor = palette.Text.WithAlpha(DRAVOLIOFlatActionButtonTokens.NormalTextAlpha)

            If spec.Emphasized Then
                fillAlpha = DRAVOLIOFlatActionButtonTokens.EmphasizedFillAlpha
                strokeAlpha = DRAVOLIOFlatActionButtonTokens.EmphasizedStrokeAlpha
            End If

            ' Disabled takes precedence over pressed and hover, and it forces shadowAlpha to 0, so
            ' Draw skips the shadow.
            If Not spec.Enabled Then
                fillAlpha = DRAVOLIOFlatActionButtonTokens.DisabledFillAlpha
                strokeAlpha = DRAVOLIOFlatActionButtonTokens.DisabledStrokeAlpha
                shadowAlpha = 0
                iconColor = palette.Icon.WithAlpha(DRAVOLIOFlatActionButtonTokens.DisabledIconAlpha)
                textColor = palette.Text.WithAlpha(DRAVOLIOFlatActionButtonTokens.DisabledTextAlpha)
            ElseIf spec.IsPressed Then
                fillAlpha = DRAVOLIOFlatActionButtonTokens.PressedFillAlpha
                strokeAlpha = DRAVOLIOFlatActionButtonTokens.PressedStrokeAlpha
                shadowAlpha = DRAVOLIOFlatActionButtonTokens.PressedShadowAlpha
                ' Pressed and hover take the icon color from their own palette entries with a
                ' fixed alpha of 224, and the text uses alpha 214, rather than the alpha tokens
                ' used for Normal and Disabled.
                iconColor = palette.IconPressed.WithAlpha(224)
                textColor = palette.Text.WithAlpha(214)
            ElseIf spec.IsHover Then
                fillAlpha = DRAVOLIOFlatActionButtonTokens.HoverFillAlpha
                strokeAlpha = DRAVOLIOFlatActionButtonTokens.HoverStrokeAlpha
                shadowAlpha = DRAVOLIOFlatActionButtonTokens.HoverShadowAlpha
                iconColor = palette.IconHover.WithAlpha(224)
                textColor = palette.Text.WithAlpha(214)
            End If

            Dim baseFill = palette.Fill
            ' A palette fill with zero alpha falls back to a fixed opaque color. Either way, the
            ' result is then mixed with SurfaceFill using factor 0.18.
            If baseFill.Alpha = 0 Then baseFill = New SKColor(230, 240, 248, 255)
            baseFill = Values.ColorMath.Mix(baseFill, palette.SurfaceFill, 0.18F)

            Dim baseStroke = palette.Stroke
            ' A fully transparent palette stroke likewise falls back to SurfaceStroke.
            If baseStroke.Alpha = 0 Then baseStroke = palette.SurfaceStroke

            Return New DRAVOLIOFlatActionButtonResolvedState() With {
                .Fill = Values.ColorMath.WithAlpha(baseFill, fillAlpha),
                .Stroke = Values.ColorMath.WithAlpha(baseStroke, strokeAlpha),
                .Icon = iconColor,
                .Text = textColor,
                .ShadowAlpha = shadowAlpha
            }
        End Function

        ''' <summary>
        ''' In compact mode only the glyph is drawn, inset from the whole button. Otherwise the
        ''' glyph is centered in a top band and the label, if any, goes in a strip below it.
        ''' </summary>
        Private Shared Sub DrawGlyphAndLabel(canvas As SKCanvas,
                                     ctx As Theming.JalriRexContext,
                                     rect As SKRect,
                                     spec As DRAVOLIOFlatActionButtonSpec,
                                     iconColor As SKColor,
                                     textColor As SKColor,
                                     dpi As Single)
            If spec.Compact Then
                ' The compact inset is the larger of a dpi-scaled minimum and a fraction of the
                ' height, and it is applied on every side.
                Dim iconPadding = Math.Max(DRAVOLIOFlatActionButtonTokens.CompactIconInsetMinDip * dpi, rect.Height * DRAVOLIOFlatActionButtonTokens.CompactIconInsetRatio)
                Dim iconRectCompact = General.PixelSnap.InsetAll(rect, iconPadding)
                DrawGlyph(canvas, iconRectCompact, dpi, spec.Glyph, iconColor)
                Return
            End If

            ' Each layout value from spec is used only when it is greater than 0. Zero or a
            ' negative value falls back to the matching token, so a spec left at its defaults gets
            ' the token layout.
            Dim iconTop = If(spec.IconTopInsetDip > 0.0F, spec.IconTopInsetDip, DRAVOLIOFlatActionButtonTokens.IconTopInsetDip)
            Dim iconAreaHeight = If(spec.IconAreaHeightRatio > 0.0F, spec.IconAreaHeightRatio, DRAVOLIOFlatActionButtonTokens.IconAreaHeightRatio)
            Dim iconScale = If(spec.IconSizeRatio > 0.0F, spec.IconSizeRatio, DRAVOLIOFlatActionButtonTokens.IconSizeRatio)
            Dim iconMin = If(spec.IconSizeMinDip > 0.0F, spec.IconSizeMinDip, DRAVOLIOFlatActionButtonTokens.IconSizeMinDip)
            Dim iconMax = If(spec.IconSizeMaxDip > 0.0F, spec.IconSizeMaxDip, DRAVOLIOFlatActionButtonTokens.IconSizeMaxDip)

            ' The icon band spans the full width, from iconTop dip below the top down to
            ' iconAreaHeight times the button height.
            Dim iconArea = New SKRect(
                rect.Left,
                rect.Top + iconTop * dpi,
                rect.Right,
                rect.Top + rect.Height * iconAreaHeight)
            ' The icon is square: the band's shorter side times iconScale, clamped to [iconMin,
            ' iconMax] dip. For example, a 60 x 30 px band with scale 0.5 gives 15 px, which stays
            ' 15 at dpi 1 with min 12 and max 20. If min exceeds max, min wins because Max is
            ' applied last.
            Dim iconSize = Math.Min(iconArea.Width, iconArea.Height) * iconScale
            iconSize = Math.Max(iconMin * dpi, Math.Min(iconMax * dpi, iconSize))
            Dim iconRect = New SKRect(
                iconArea.MidX - iconSize * 0.5F,
                iconArea.MidY - iconSize * 0.5F,
                iconArea.MidX + iconSize * 0.5F,
                iconArea.MidY + iconSize * 0.5F)

            DrawGlyph(canvas, iconRect, dpi, spec.Glyph, iconColor)

            ' A Nothing label is treated as empty, and an empty label returns here after the icon
            ' has already been painted.
            Dim labelText = If(spec.Label, String.Empty)
            If labelText.Length = 0 Then Return

            Dim labelTopRatio = If(spec.LabelTopRatio > 0.0F, spec.LabelTopRatio, DRAVOLIOFlatActionButtonTokens.LabelTopRatio)
            Dim labelBottomInset = If(spec.LabelBottomInsetDip > 0.0F, spec.LabelBottomInsetDip, DRAVOLIOFlatActionButtonTokens.LabelBottomInsetDip)

            ' The label strip starts at labelTopRatio of the height, is inset by LabelSideInsetDip
            ' on both sides, and ends labelBottomInset dip above the bottom.
            Dim labelRect = New SKRect(rect.Left + DRAVOLIOFlatActionButtonTokens.LabelSideInsetDip * dpi, rect.Top + rect.Height * labelTopRatio, rect.Right - DRAVOLIOFlatActionButtonTokens.LabelSideInsetDip * dpi, rect.Bottom - labelBottomInset * dpi)
            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                labelText,
                labelRect,
                dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                textColor,
                Values.TypographyTextPrimitives.TextAlign.Center,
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
        ''' Maps the button glyph kind to an outline icon from DRAVOLIOIconPainter, with Fit drawn
        ''' as the Expand icon. FlipHorizontal is drawn locally, and a kind not listed here draws
        ''' nothing.
        ''' </summary>
        Private Shared Sub DrawGlyph(canvas As SKCanvas,
                             iconRect As SKRect,
                             dpi As Single,
                             glyph As DRAVOLIOFlatActionButtonGlyphKind,
                             color As SKColor)
            Select Case glyph
                Case DRAVOLIOFlatActionButtonGlyphKind.ZoomIn
                    Icons.DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, Icons.DRAVOLIOIconKind.ZoomIn, color, Icons.DRAVOLIOIconStyle.Outline, Nothing)
                Case DRAVOLIOFlatActionButtonGlyphKind.ZoomOut
                    Icons.DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, Icons.DRAVOLIOIconKind.ZoomOut, color, Icons.DRAVOLIOIconStyle.Outline, Nothing)
                Case DRAVOLIOFlatActionButtonGlyphKind.Fit
                    Icons.DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, Icons.DRAVOLIOIconKind.Expand, color, Icons.DRAVOLIOIconStyle.Outline, Nothing)
                Case DRAVOLIOFlatActionButtonGlyphKind.RotateRight
                    Icons.DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, Icons.DRAVOLIOIconKind.RotateRight, color, Icons.DRAVOLIOIconStyle.Outline, Nothing)
                Case DRAVOLIOFlatActionButtonGlyphKind.Export
                    Icons.DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, Icons.DRAVOLIOIconKind.Export, color, Icons.DRAVOLIOIconStyle.Outline, Nothing)
                Case DRAVOLIOFlatActionButtonGlyphKind.ResetView
                    Icons.DRAVOLIOIconPainter.Draw(canvas, iconRect, dpi, Icons.DRAVOLIOIconKind.ResetView, color, Icons.DRAVOLIOIconStyle.Outline, Nothing)
                Case DRAVOLIOFlatActionButtonGlyphKind.FlipHorizontal
                    DrawFlipGlyph(canvas, iconRect, dpi, color)
            End Select
        End Sub
        ''' <summary>
        ''' Draws a vertical divider with a horizontal arrow on each side pointing outward. For a 24
        ''' px square at dpi 1, the divider runs from 3.84 to 20.16, leftX is 2.88, rightX is 21.12
        ''' and arrowWing is max(4, 3.36) = 4. The left shaft therefore runs from 2.88 to 8, leaving
        ''' a 4 px gap before the center at 12.
        ''' </summary>
        Private Shared Sub DrawFlipGlyph(canvas As SKCanvas,
                                 ByVal iconRect As SKRect,
                                 ByVal dpi As Single,
                                 ByVal color As SKColor)
            ' A rect of 1 px or less in either direction draws nothing.
            If canvas Is Nothing OrElse iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Return

            Dim scale = General.PixelSnap.SafeDpi(dpi)
            ' The stroke width grows with dpi but stays at least 1.2 px.
            Dim strokeWidth = Math.Max(1.2F, 1.4F * scale)
            Dim centerX = iconRect.MidX
            Dim baseTop = iconRect.Top + iconRect.Height * 0.16F
            Dim baseBottom = iconRect.Bottom - iconRect.Height * 0.16F

            Dim leftX = iconRect.Left + iconRect.Width * 0.12F
            Dim rightX = iconRect.Right - iconRect.Width * 0.12F
            Dim arrowWing = Math.Max(4.0F * scale, iconRect.Width * 0.14F)

            Using pen As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = strokeWidth,
                    .Color = color,
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeJoin = SKStrokeJoin.Round
                }
                canvas.DrawLine(centerX, baseTop, centerX, baseBottom, pen)

                ' Each arrow is a shaft plus two head lines that start arrowWing in from the tip
                ' and arrowWing above or below it, which gives a 45-degree head meeting at the
                ' tip.
                canvas.DrawLine(leftX, iconRect.MidY, centerX - arrowWing, iconRect.MidY, pen)
                canvas.DrawLine(leftX + arrowWing, iconRect.MidY - arrowWing, leftX, iconRect.MidY, pen)
                canvas.DrawLine(leftX + arrowWing, iconRect.MidY + arrowWing, leftX, iconRect.MidY, pen)

                ' The right arrow mirrors the left about centerX, with its tip at rightX.
                canvas.DrawLine(centerX + arrowWing, iconRect.MidY, rightX, iconRect.MidY, pen)
                canvas.DrawLine(rightX - arrowWing, iconRect.MidY - arrowWing, rightX, iconRect.MidY, pen)
                canvas.DrawLine(rightX - arrowWing, iconRect.MidY + arrowWing, rightX, iconRect.MidY, pen)
            End Using
        End Sub

    End Class
End Namespace
