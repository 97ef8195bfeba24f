Imports JalriRex.Controls
Imports JalriRex.General
Imports JalriRex.Icons
Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Holds no drawing resources. Paints are created per call and Dispose only stops further
    ''' drawing.
    ''' </summary>
    Friend NotInheritable Class GlyphButtonRenderer
        Implements IDisposable

        ''' <summary>
        ''' The three colours for one draw call: DrawBackground uses FillColor and StrokeColor, and
        ''' DrawIcon receives only GlyphColor. As a structure it is passed by value, so the callees
        ''' cannot change the caller's copy.
        ''' </summary>
        Private Structure GlyphButtonPalette
            Public FillColor As SKColor
            Public StrokeColor As SKColor
            Public GlyphColor As SKColor
        End Structure

        ''' <summary>
        ''' This is the inset on every side of the icon, multiplied by the value from
        ''' PixelSnap.SafeDpi. If that value is 1.5, the padding is 3 px a side, and 24x20 px bounds
        ''' leave an 18x14 px icon rect.
        ''' </summary>
        Private Const IconPaddingDip As Single = 2.0F
        ''' <summary>
        ''' Set only by Dispose and read at the start of Draw. Nothing resets it, so a disposed
        ''' renderer never draws again.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Checks the inputs, clamps opacity to the range 0 to 1, picks the three colours from
        ''' state and intent, then draws the rounded background and the icon on top of it. Opacity
        ''' multiplies every alpha the palette uses, so one value fades fill, stroke and glyph
        ''' together.
        ''' </summary>
        Public Sub Draw(canvas As SKCanvas,
                    ctx As ThemeContext,
                    boundsPx As SKRect,
                    state As GlyphButtonVisualState,
                    opacity As Single,
                    intent As GlyphButtonIntent,
                    iconKind As DRAVOLIOIconKind,
                    iconStyle As DRAVOLIOIconStyle)
            ' After Dispose, a call returns quietly instead of throwing.
            If _disposed Then Exit Sub
            ' Every colour lookup reads ctx, so without it there is nothing to resolve. A missing
            ' canvas leaves nothing to draw on.
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            ' Bounds of 1 px or less on either side are skipped. DrawIcon and DrawBackground
            ' repeat this check on their own inputs.
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Exit Sub

            ' NaN or infinite opacity draws fully opaque. Negative opacity draws nothing, and
            ' values above 1 are capped.
            opacity = Clamp01(opacity)

            ' Only the icon path uses dpi. The corner radius below comes straight from the pixel
            ' bounds and does not change with dpi.
            Dim dpi As Single =
                PixelSnap.SafeDpi(ctx.Dpi)

            ' Used as the corner radius, 34% of the shorter side. For example, 24x20 px bounds
            ' give 6.8 px.
            Dim halfMinSide As Single =
                Math.Min(boundsPx.Width, boundsPx.Height) * 0.34F

            ' This runs after Clamp01, so every ScaleAlphaByte and ScaleColorAlpha call sees an
            ' opacity between 0 and 1.
            Dim palette As GlyphButtonPalette =
                ResolvePalette(ctx, state, opacity, intent)

            ' Background is drawn before the icon so the glyph sits on top of fill and stroke.
            DrawBackground(
                canvas,
                boundsPx,
                halfMinSide,
                palette
            )

            ' The icon uses only the glyph colour. Fill and stroke have no effect on how the glyph
            ' looks.
            DrawIcon(
                canvas,
                boundsPx,
                dpi,
                iconKind,
                iconStyle,
                palette.GlyphColor
            )
        End Sub

        ''' <summary>
        ''' Shrinks the bounds by the dpi-scaled padding and passes the inner rect to
        ''' DRAVOLIOIconPainter.Draw. It returns early when there is no icon, the glyph is
        ''' invisible, or the rect is too small.
        ''' </summary>
        Private Shared Sub DrawIcon(canvas As SKCanvas,
                                    boundsPx As SKRect,
                                    dpi As Single,
                                    iconKind As DRAVOLIOIconKind,
                                    iconStyle As DRAVOLIOIconStyle,
                                    glyphColor As SKColor)
            If canvas Is Nothing Then Exit Sub
            If iconKind = DRAVOLIOIconKind.None Then Exit Sub
            ' Fully transparent glyphs are skipped; opacity 0 makes every alpha 0.
            If glyphColor.Alpha = 0 Then Exit Sub
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Exit Sub

            ' Sanitises dpi here too, so this method does not depend on what the caller passed.
            dpi = PixelSnap.SafeDpi(dpi)

            ' Padding scales with dpi. If it leaves 1 px or less, no icon is drawn.
            Dim iconPaddingPx As Single = IconPaddingDip * dpi

            ' With 24x20 px bounds and a dpi value of 1, the padding is 2 px, and the rect runs
            ' from Left+2 to Right-2 and Top+2 to Bottom-2, which is 20x16 px.
            Dim iconRect As New SKRect(
            boundsPx.Left + iconPaddingPx,
            boundsPx.Top + iconPaddingPx,
            boundsPx.Right - iconPaddingPx,
            boundsPx.Bottom - iconPaddingPx)

            ' With 20 px tall bounds, a padding of 9.5 px or more leaves a height of 1 px or less,
            ' so the icon is skipped while the background may still have been drawn.
            If iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Exit Sub

            ' The painter gets the sanitised dpi along with the inset rect, the kind, the colour
            ' and the style. The final argument is always Nothing here.
            DRAVOLIOIconPainter.Draw(
            canvas,
            iconRect,
            dpi,
            iconKind,
            glyphColor,
            iconStyle,
            Nothing)
        End Sub

        ''' <summary>
        ''' Each listed state replaces all three colours. Normal replaces only the glyph, so a
        ''' Normal button shows no fill or stroke.
        ''' </summary>
        Private Shared Function ResolvePalette(ctx As ThemeContext,
                                       state As GlyphButtonVisualState,
                                       opacity As Single,
                                       intent As GlyphButtonIntent) As GlyphButtonPalette
            ' Defaults to transparent fill and stroke with the normal glyph. A state value not
            ' listed below draws only the glyph with no background.
            Dim palette As New GlyphButtonPalette With {
            .FillColor = SKColors.Transparent,
            .StrokeColor = SKColors.Transparent,
            .GlyphColor = ResolveNormalGlyph(ctx, opacity, intent)
        }

            ' Hover and Pressed take intent into account. Disabled does not, so every intent looks
            ' the same there.
            Select Case state
                Case GlyphButtonVisualState.Normal
                    palette.GlyphColor = ResolveNormalGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Hover
                    palette.FillColor = ResolveHoverFill(ctx, opacity, intent)
                    palette.StrokeColor = ResolveHoverStroke(ctx, opacity, intent)
                    palette.GlyphColor = ResolveHoverGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Pressed
                    palette.FillColor = ResolvePressedFill(ctx, opacity, intent)
                    palette.StrokeColor = ResolvePressedStroke(ctx, opacity, intent)
                    palette.GlyphColor = ResolvePressedGlyph(ctx, opacity, intent)

                Case GlyphButtonVisualState.Disabled
                    palette.FillColor = ResolveDisabledFill(ctx, opacity)
                    palette.StrokeColor = ResolveDisabledStroke(ctx, opacity)
                    palette.GlyphColor = ResolveDisabledGlyph(ctx, opacity)
            End Select

            Return palette
        End Function

        ''' <summary>
        ''' Any intent other than Toolbar, Danger included, gets MutedText at alpha 220. Danger has
        ''' no separate normal look.
        ''' </summary>
        Private Shared Function ResolveNormalGlyph(ctx As ThemeContext,
                                           opacity As Single,
                                           intent As GlyphButtonIntent) As SKColor
            ' Toolbar intent ignores the theme's interaction layers and uses InverseText with
            ' fixed white overlays.
            If intent = GlyphButtonIntent.Toolbar Then
                ' With opacity 0.5, ScaleAlphaByte(238, 0.5) is 119.
                Return ColorMath.WithAlpha(
                    ctx.TextColorTheme.InverseText,
                    ScaleAlphaByte(238, opacity))
            End If

            Return ColorMath.WithAlpha(
                ctx.TextColorTheme.MutedText,
                ScaleAlphaByte(220, opacity))
        End Function

        ''' <summary>
        ''' The branches are checked in a fixed order: Toolbar, then Danger, then the theme's hover
        ''' fill layer, then the fallback. Toolbar and Danger return first, so the theme's layer
        ''' never affects them.
        ''' </summary>
        Private Shared Function ResolveHoverFill(ctx As ThemeContext,
                                         opacity As Single,
                                         intent As GlyphButtonIntent) As SKColor
            ' At full opacity this is white at alpha 26, a faint lightening over whatever lies
            ' behind the button.
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(
                    SKColors.White,
                    ScaleAlphaByte(26, opacity))
            End If

            ' Danger uses the theme's semantic danger colour at alpha 34, so the hover fill takes
            ' that hue.
            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(
                    ctx.Theme.Semantics.Danger,
                    ScaleAlphaByte(34, opacity))
            End If

            ' An enabled theme layer keeps its own colour with its alpha scaled. For example,
            ' layer alpha 200 at opacity 1 gives 60.
            Dim layer = ctx.InteractionTheme.Hover.Fill
            If layer.Enabled Then
                ' Another example: layer alpha 255 at opacity 0.5 gives 255 × 0.15 = 38.25, which
                ' rounds to 38.
                Return ScaleColorAlpha(layer.Color, 0.3F * opacity)
            End If

            ' Fallback when the theme disables the hover fill layer.
            Return ColorMath.WithAlpha(
                ColorMath.Mix(ctx.TextColorTheme.PrimaryText, SKColors.White, 0.12F),
                ScaleAlphaByte(26, opacity))
        End Function

        ''' <summary>
        ''' Follows the same order as ResolveHoverFill, but reads the hover Ring layer instead of
        ''' Fill. The stroke alpha values are higher than the fill values, so the outline stands out
        ''' over the fill.
        ''' </summary>
        Private Shared Function ResolveHoverStroke(ctx As ThemeContext,
                                           opacity As Single,
                                           intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(
                    SKColors.White,
                    ScaleAlphaByte(58, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                ' Blends Danger and PrimaryText by 0.18 with MixPerceptual, then sets the alpha to
                ' 132 scaled by opacity.
                Return ColorMath.WithAlpha(
                    ColorMath.MixPerceptual(
                        ctx.Theme.Semantics.Danger,
                        ctx.TextColorTheme.PrimaryText,
                        0.18F),
                    ScaleAlphaByte(132, opacity))
            End If

            Dim layer = ctx.InteractionTheme.Hover.Ring
            If layer.Enabled Then
                ' Layer alpha 255 at opacity 1 gives 255 × 0.42 = 107.1, which becomes 107.
                Return ScaleColorAlpha(layer.Color, 0.42F * opacity)
            End If

            ' When the ring layer is off, a faint MutedText outline at alpha 44 is used instead.
            Return ColorMath.WithAlpha(
                ctx.TextColorTheme.MutedText,
                ScaleAlphaByte(44, opacity))
        End Function

        ''' <summary>
        ''' The glyph alphas for hover (255, 248 and 236) are all above the normal ones (238 and
        ''' 220). At equal opacity, the glyph is more opaque on hover than at rest.
        ''' </summary>
        Private Shared Function ResolveHoverGlyph(ctx As ThemeContext,
                                          opacity As Single,
                                          intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(
                    ctx.TextColorTheme.InverseText,
                    ScaleAlphaByte(255, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(
                    ColorMath.MixPerceptual(
                        ctx.Theme.Semantics.Danger,
                        ctx.TextColorTheme.PrimaryText,
                        0.1F),
                    ScaleAlphaByte(248, opacity))
            End If

            ' The hover glyph is tinted from the hover ring colour, not from the fill.
            Dim layer = ctx.InteractionTheme.Hover.Ring
            If layer.Enabled Then
                Return ColorMath.WithAlpha(
                    ColorMath.MixPerceptual(
                        ctx.TextColorTheme.PrimaryText,
                        layer.Color,
                        0.18F),
                    ScaleAlphaByte(236, opacity))
            End If

            ' This uses the same alpha 236 as the ring-tinted branch, so switching the ring layer
            ' on or off changes only the hue.
            Return ColorMath.WithAlpha(
                ctx.TextColorTheme.PrimaryText,
                ScaleAlphaByte(236, opacity))
        End Function

        ''' <summary>
        ''' Each pressed value is higher than its hover counterpart: Toolbar 40 against 26, Danger
        ''' 52 against 34, layer 0.38 against 0.3, fallback 42 against 26. Pressing therefore
        ''' darkens or strengthens the hover look.
        ''' </summary>
        Private Shared Function ResolvePressedFill(ctx As ThemeContext,
                                           opacity As Single,
                                           intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(
                    SKColors.White,
                    ScaleAlphaByte(40, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(
                    ctx.Theme.Semantics.Danger,
                    ScaleAlphaByte(52, opacity))
            End If

            ' Reads the Pressed layers, not the Hover ones, so a theme can turn these on and off
            ' separately.
            Dim layer = ctx.InteractionTheme.Pressed.Fill
            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.38F * opacity)
            End If

            ' The fallback blends with Black, whereas the hover fallback blends with White.
            Return ColorMath.WithAlpha(
                ColorMath.Mix(ctx.TextColorTheme.PrimaryText, SKColors.Black, 0.12F),
                ScaleAlphaByte(42, opacity))
        End Function

        ''' <summary>
        ''' The pressed stroke alphas also rise above hover: 86 against 58, 156 against 132, 0.52
        ''' against 0.42, and 66 against 44.
        ''' </summary>
        Private Shared Function ResolvePressedStroke(ctx As ThemeContext,
                                             opacity As Single,
                                             intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(
                    SKColors.White,
                    ScaleAlphaByte(86, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(
                    ColorMath.MixPerceptual(
                        ctx.Theme.Semantics.Danger,
                        ctx.TextColorTheme.PrimaryText,
                        0.12F),
                    ScaleAlphaByte(156, opacity))
            End If

            Dim layer = ctx.InteractionTheme.Pressed.Ring
            If layer.Enabled Then
                ' Layer alpha 200 at opacity 1 gives 200 × 0.52 = 104.
                Return ScaleColorAlpha(layer.Color, 0.52F * opacity)
            End If

            Return ColorMath.WithAlpha(
                ctx.TextColorTheme.MutedText,
                ScaleAlphaByte(66, opacity))
        End Function

        ''' <summary>
        ''' The tint factors for Danger (0.06) and the ring (0.24) differ from hover (0.1 and 0.18).
        ''' The alpha reaches 255 or 250 at full opacity.
        ''' </summary>
        Private Shared Function ResolvePressedGlyph(ctx As ThemeContext,
                                            opacity As Single,
                                            intent As GlyphButtonIntent) As SKColor
            If intent = GlyphButtonIntent.Toolbar Then
                Return ColorMath.WithAlpha(
                    ctx.TextColorTheme.InverseText,
                    ScaleAlphaByte(255, opacity))
            End If

            If intent = GlyphButtonIntent.Danger Then
                Return ColorMath.WithAlpha(
                    ColorMath.MixPerceptual(
                        ctx.Theme.Semantics.Danger,
                        ctx.TextColorTheme.PrimaryText,
                        0.06F),
                    ScaleAlphaByte(255, opacity))
            End If

            ' The pressed glyph is also tinted from a ring layer, here the Pressed ring rather
            ' than the Pressed fill.
            Dim layer = ctx.InteractionTheme.Pressed.Ring
            If layer.Enabled Then
                Return ColorMath.WithAlpha(
                    ColorMath.MixPerceptual(
                        ctx.TextColorTheme.PrimaryText,
                        layer.Color,
                        0.24F),
                    ScaleAlphaByte(250, opacity))
            End If

            Return ColorMath.WithAlpha(
                ctx.TextColorTheme.PrimaryText,
                ScaleAlphaByte(250, opacity))
        End Function

        ''' <summary>
        ''' Disabled colours take no intent, so Toolbar and Danger buttons look the same when
        ''' disabled.
        ''' </summary>
        Private Shared Function ResolveDisabledFill(ctx As ThemeContext,
                                            opacity As Single) As SKColor
            Dim layer = ctx.InteractionTheme.DisabledFill
            ' Layer alpha 255 at opacity 1 gives 86.7, which rounds to 87.
            If layer.Enabled Then
                Return ScaleColorAlpha(layer.Color, 0.34F * opacity)
            End If

            Return ColorMath.WithAlpha(
                ctx.TextColorTheme.DisabledText,
                ScaleAlphaByte(14, opacity))
        End Function

        Private Shared Function ResolveDisabledStroke(ctx As ThemeContext,
                                              opacity As Single) As SKColor
            ' Always returns a colour, so the disabled stroke is drawn unless opacity scales it to
            ' zero.
            Return ColorMath.WithAlpha(
            ctx.TextColorTheme.DisabledText,
            ScaleAlphaByte(20, opacity))
        End Function

        ''' <summary>
        ''' At full opacity this is DisabledText at alpha 120, a little under half opaque. At
        ''' opacity 0.5 it becomes 60.
        ''' </summary>
        Private Shared Function ResolveDisabledGlyph(ctx As ThemeContext,
                                             opacity As Single) As SKColor
            Return ColorMath.WithAlpha(
            ctx.TextColorTheme.DisabledText,
            ScaleAlphaByte(120, opacity))
        End Function

        ''' <summary>
        ''' Draws the fill first and the stroke second with the same radius, so the outline lies
        ''' over the fill's edge. Either layer can be absent on its own.
        ''' </summary>
        Private Shared Sub DrawBackground(canvas As SKCanvas,
                                  boundsPx As SKRect,
                                  radius As Single,
                                  palette As GlyphButtonPalette)
            If canvas Is Nothing Then Exit Sub
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Exit Sub

            ' A zero-alpha fill or stroke allocates no paint and draws nothing.
            If palette.FillColor.Alpha > 0 Then
                Using fill As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = palette.FillColor
            }
                    ' The same radius is used for x and y, so the corners are circular arcs.
                    canvas.DrawRoundRect(boundsPx, radius, radius, fill)
                End Using
            End If

            If palette.StrokeColor.Alpha > 0 Then
                Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = 1.0F,
                .Color = palette.StrokeColor
            }
                    ' Skia centres the 1 px stroke on the rect edge, so half of it lies outside
                    ' boundsPx.
                    canvas.DrawRoundRect(boundsPx, radius, radius, stroke)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Keeps the colour's RGB and sets a new alpha equal to the old alpha times mul, rounded
        ''' and clamped to 0 to 255. Every caller here passes a factor of at most 0.52 times a
        ''' clamped opacity.
        ''' </summary>
        Private Shared Function ScaleColorAlpha(color As SKColor, mul As Single) As SKColor
            ' Zero or negative multipliers give fully transparent, which DrawBackground then
            ' skips.
            If mul <= 0.0F Then
                Return SKColors.Transparent
            End If

            ' CInt rounds to nearest with ties to even rather than truncating.
            Dim a As Integer = CInt(color.Alpha * mul)
            ' The clamp keeps CByte from failing if a multiplier above 1 ever made the product
            ' exceed 255.
            If a < 0 Then
                a = 0
            ElseIf a > 255 Then
                a = 255
            End If

            ' After the clamp, a always fits in a byte.
            Return ColorMath.WithAlpha(color, CByte(a))
        End Function

        ''' <summary>
        ''' Scales a fixed alpha byte by opacity. After Clamp01 the product stays between 0 and 255,
        ''' and the clamps below guard other inputs.
        ''' </summary>
        Private Shared Function ScaleAlphaByte(value As Byte, opacity As Single) As Byte
            ' At opacity 0 every colour comes back with alpha 0, so DrawBackground and DrawIcon
            ' both skip drawing.
            If opacity <= 0.0F Then Return 0

            ' Rounds half to even: 238 at opacity 0.75 is 178.5, which gives 178.
            Dim scaled As Integer = CInt(value * opacity)
            If scaled < 0 Then
                scaled = 0
            ElseIf scaled > 255 Then
                scaled = 255
            End If

            Return CByte(scaled)
        End Function

        ''' <summary>
        ''' Limits opacity to the range 0 to 1 before any alpha is scaled. Examples: -0.2 gives 0,
        ''' 1.7 gives 1, and 0.4 stays 0.4.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            ' Non-finite input means full opacity, not none.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Only sets the flag, since the class keeps no drawing resources between calls.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeat calls do nothing; after the first call, Draw exits immediately.
            If _disposed Then Exit Sub
            ' The flag is never cleared, so a new renderer is needed to draw again.
            _disposed = True
        End Sub

    End Class

End Namespace
