' Turns a frame surface theme into the spec for the three frame layers: body fill, top lift and
' border ring. Build first maps theme colors to a palette using fixed small mixes, scales every
' palette alpha by the caller's opacity, and then runs three independent Select Case tables.
' BuildBody and BuildLift are keyed by the surface strength, and BuildBorder by the border
' strength. Every number in the tables is constant; only the palette colors and which layers have
' nonzero alpha depend on input. BuildBorder is also called directly with a ready border palette,
' which bypasses the palette and opacity steps.
Imports ZenleNor.Values
Imports ZenleNor.Theming

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Maps DRAVOLIO theme tokens into the three DRAVOLIOSurfaceFrame layers.
    '''
    ''' <para><b>STRENGTH:</b> Determined</para>
    ''' <para>
    ''' Line and border strength levels are governed by subtokens, not
    ''' creative ratios. Strength selection is explicit and static. Default
    ''' material strength is Level 5 and border strength is Level 5 until
    ''' ProposalDefinition governs each consumer. Material strength and border
    ''' strength are independent axes.
    ''' </para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceFrameFactory

        Private Sub New()
        End Sub

        ' ── Spec build ───────────────────────────────────────────────────────

        Friend Shared Function Build(
            surfaceTheme As IMASFrameSurfaceTheme,
            Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
            Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
            Optional opacity As Single = 1.0F
        ) As DRAVOLIOSurfaceFrameSpec

            ' A null theme throws here; DRAVOLIOSurfaceFramePainter returns early on a null
            ' interface theme before reaching this call.
            If surfaceTheme Is Nothing Then Throw New ArgumentNullException("surfaceTheme")

            Dim palette As DRAVOLIOSurfaceFramePalette = BuildPalette(surfaceTheme)
            ' Opacity is applied before the strength tables run, so strength multipliers scale
            ' already-faded alphas: outer alpha 52 at opacity 0.5 becomes 26, and Level5's outer
            ' multiplier of 1.0 keeps it at 26.
            palette = ApplyOpacity(palette, opacity)

            Dim spec As New DRAVOLIOSurfaceFrameSpec()
            spec.Body = BuildBody(palette, surfaceStrength)
            spec.Lift = BuildLift(palette, surfaceStrength)
            ' The border uses borderStrength while body and lift use surfaceStrength, so the two
            ' axes can differ, for example a Level2 body under a Level6 border.
            spec.Border = BuildBorder(palette.Border, borderStrength)
            Return spec
        End Function

        ''' <summary>
        ''' Runs the same steps as the interface overload, reading the same colors from the profile
        ''' type.
        ''' </summary>
        Friend Shared Function Build(
            surfaceTheme As DRAVOLIOSurfaceFrameThemeProfile,
            Optional surfaceStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
            Optional borderStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level5,
            Optional opacity As Single = 1.0F
        ) As DRAVOLIOSurfaceFrameSpec

            Dim palette As DRAVOLIOSurfaceFramePalette = BuildPalette(surfaceTheme)
            palette = ApplyOpacity(palette, opacity)

            Dim spec As New DRAVOLIOSurfaceFrameSpec()
            spec.Body = BuildBody(palette, surfaceStrength)
            spec.Lift = BuildLift(palette, surfaceStrength)
            spec.Border = BuildBorder(palette.Border, borderStrength)
            Return spec
        End Function

        ' ── Theme → palette mapping ──────────────────────────────────────────

        Private Shared Function BuildPalette(surfaceTheme As IMASFrameSurfaceTheme) As DRAVOLIOSurfaceFramePalette
            Dim surfaceTop As SkiaSharp.SKColor = surfaceTheme.SurfaceTop
            Dim surfaceMid As SkiaSharp.SKColor = surfaceTheme.SurfaceMid
            Dim surfaceBottom As SkiaSharp.SKColor = surfaceTheme.SurfaceBot
            Dim materialWash As SkiaSharp.SKColor = surfaceTheme.MaterialWash
            Dim borderHairline As SkiaSharp.SKColor = surfaceTheme.BorderHairline
            ' The mixes are chained: top first moves 6% toward FallbackFill and the result then
            ' moves 8% toward ColdTint, so reordering these lines changes the output.
            surfaceTop = ColorMath.Mix(surfaceTop, surfaceTheme.FallbackFill, 0.06F)
            surfaceTop = ColorMath.Mix(surfaceTop, surfaceTheme.ColdTint, 0.08F)
            surfaceMid = ColorMath.Mix(surfaceMid, surfaceTheme.FallbackFill, 0.04F)
            surfaceMid = ColorMath.Mix(surfaceMid, surfaceTheme.MaterialWash, 0.06F)
            ' Bottom is mixed 3% toward a copy of itself darkened by 2.5%, then 2% toward
            ' ColdTint.
            surfaceBottom = ColorMath.Mix(surfaceBottom, ColorMath.TowardBlack(surfaceBottom, 0.025F), 0.03F)
            surfaceBottom = ColorMath.Mix(surfaceBottom, surfaceTheme.ColdTint, 0.02F)
            materialWash = ColorMath.Mix(materialWash, surfaceTheme.ColdTint, 0.08F)
            borderHairline = ColorMath.Mix(borderHairline, surfaceTheme.BorderAccent, 0.1F)
            ' Outer and inner border colors are blended linearly 4% and 8% toward the already
            ' adjusted mid color, then given the fixed alphas 52 and 12.
            Dim borderOuter As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderOuter, surfaceMid, 0.04F), 52.0F)
            Dim borderInner As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderInner, surfaceMid, 0.08F), 12.0F)

            ' ColdTintAlpha starts at 18 before opacity and strength scaling, and LiftHeightPx 0
            ' makes BuildLift emit HeightPx 0 for every Build call.
            Return New DRAVOLIOSurfaceFramePalette() With {
        .TopColor = surfaceTop,
        .MidColor = surfaceMid,
        .BottomColor = surfaceBottom,
        .WashColor = materialWash,
        .DrawColdTint = True,
        .ColdTintColor = surfaceTheme.ColdTint,
        .ColdTintAlpha = 18,
        .DrawLift = True,
        .LiftTopColor = surfaceTheme.TopLift,
        .LiftMidColor = surfaceTheme.ColdTint,
        .LiftInsetXPx = 5.0F,
        .LiftInsetTopPx = 2.0F,
        .LiftHeightPx = 0.0F,
        .Border = New DRAVOLIOSurfaceFrameBorderPalette() With {
            .OuterColor = borderOuter,
            .InnerColor = borderInner,
            .HairlineColor = borderHairline,
            .GlowColor = surfaceTheme.BorderAccent}}
        End Function

        ''' <summary>
        ''' Line for line the same mapping as the overload above, except that it reads SurfaceBottom
        ''' where the interface exposes SurfaceBot; an edit to one overload must be mirrored in the
        ''' other for both theme sources to render alike.
        ''' </summary>
        Private Shared Function BuildPalette(surfaceTheme As DRAVOLIOSurfaceFrameThemeProfile) As DRAVOLIOSurfaceFramePalette
            Dim surfaceTop As SkiaSharp.SKColor = surfaceTheme.SurfaceTop
            Dim surfaceMid As SkiaSharp.SKColor = surfaceTheme.SurfaceMid
            Dim surfaceBottom As SkiaSharp.SKColor = surfaceTheme.SurfaceBottom
            Dim materialWash As SkiaSharp.SKColor = surfaceTheme.MaterialWash
            Dim borderHairline As SkiaSharp.SKColor = surfaceTheme.BorderHairline
            surfaceTop = ColorMath.Mix(surfaceTop, surfaceTheme.FallbackFill, 0.06F)
            surfaceTop = ColorMath.Mix(surfaceTop, surfaceTheme.ColdTint, 0.08F)
            surfaceMid = ColorMath.Mix(surfaceMid, surfaceTheme.FallbackFill, 0.04F)
            surfaceMid = ColorMath.Mix(surfaceMid, surfaceTheme.MaterialWash, 0.06F)
            surfaceBottom = ColorMath.Mix(surfaceBottom, ColorMath.TowardBlack(surfaceBottom, 0.025F), 0.03F)
            surfaceBottom = ColorMath.Mix(surfaceBottom, surfaceTheme.ColdTint, 0.02F)
            materialWash = ColorMath.Mix(materialWash, surfaceTheme.ColdTint, 0.08F)
            borderHairline = ColorMath.Mix(borderHairline, surfaceTheme.BorderAccent, 0.1F)
            Dim borderOuter As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderOuter, surfaceMid, 0.04F), 52.0F)
            Dim borderInner As SkiaSharp.SKColor = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderInner, surfaceMid, 0.08F), 12.0F)

            Return New DRAVOLIOSurfaceFramePalette() With {
        .TopColor = surfaceTop,
        .MidColor = surfaceMid,
        .BottomColor = surfaceBottom,
        .WashColor = materialWash,
        .DrawColdTint = True,
        .ColdTintColor = surfaceTheme.ColdTint,
        .ColdTintAlpha = 18,
        .DrawLift = True,
        .LiftTopColor = surfaceTheme.TopLift,
        .LiftMidColor = surfaceTheme.ColdTint,
        .LiftInsetXPx = 5.0F,
        .LiftInsetTopPx = 2.0F,
        .LiftHeightPx = 0.0F,
        .Border = New DRAVOLIOSurfaceFrameBorderPalette() With {
            .OuterColor = borderOuter,
            .InnerColor = borderInner,
            .HairlineColor = borderHairline,
            .GlowColor = surfaceTheme.BorderAccent}}
        End Function

        ' ── Strength dispatch → emitted spec via static lookup table ─────────
        '
        ' All numeric values below are STATIC. They are governed by subtokens
        ' and do not vary with caller context.
        ' The dispatch is a lookup, not a calculation.

        ' BODY: alpha-multiply the wash color and cold tint as strength dampens.
        Friend Shared Function BuildBody(
            palette As DRAVOLIOSurfaceFramePalette,
            strength As DRAVOLIOSurfaceFrameStrength
        ) As DRAVOLIOSurfaceFrameBodySpec

            ' Wash multiplier scales the wash color alpha.
            ' ColdTint multiplier scales the cold tint alpha.
            Dim washMul As Single
            Dim tintMul As Single

            ' Level1 zeroes both multipliers, which makes ScaleAlpha return Transparent for the
            ' wash and turns the cold tint off. Any value outside Level1 to Level6 falls to Case
            ' Else and behaves like Level6.
            Select Case strength
                Case DRAVOLIOSurfaceFrameStrength.Level1 : washMul = 0.0F : tintMul = 0.0F      ' no body
                Case DRAVOLIOSurfaceFrameStrength.Level2 : washMul = 0.18F : tintMul = 0.2F     ' barely-there
                Case DRAVOLIOSurfaceFrameStrength.Level3 : washMul = 0.38F : tintMul = 0.42F    ' soft
                Case DRAVOLIOSurfaceFrameStrength.Level4 : washMul = 0.62F : tintMul = 0.62F    ' moderate
                Case DRAVOLIOSurfaceFrameStrength.Level5 : washMul = 0.84F : tintMul = 0.84F    ' default
                Case DRAVOLIOSurfaceFrameStrength.Level6 : washMul = 1.0F : tintMul = 1.0F      ' strongest
                Case Else : washMul = 1.0F : tintMul = 1.0F
            End Select

            ' Top, mid and bottom pass through unscaled; only the wash and the cold tint follow
            ' strength. At opacity 1 and Level5, ColdTintAlpha is 18 times 0.84 = 15.12, which
            ' ScaleByte rounds to 15.
            Return New DRAVOLIOSurfaceFrameBodySpec() With {
        .TopColor = palette.TopColor,
        .MidColor = palette.MidColor,
        .BottomColor = palette.BottomColor,
        .WashColor = ScaleAlpha(palette.WashColor, washMul),
        .DrawColdTint = palette.DrawColdTint AndAlso tintMul > 0.001F,
        .ColdTintColor = palette.ColdTintColor,
        .ColdTintAlpha = ScaleByte(palette.ColdTintAlpha, tintMul)
    }
        End Function

        ' LIFT: skipped entirely for L1 and L2. Otherwise the lift colors carry
        ' scaled alpha values with a height multiplier (L3=0.92, L4=1, L5=1.06, L6=1.12).
        Friend Shared Function BuildLift(
            palette As DRAVOLIOSurfaceFramePalette,
            strength As DRAVOLIOSurfaceFrameStrength
        ) As DRAVOLIOSurfaceFrameLiftSpec

            ' Draw gate, alpha multipliers, and height multiplier
            ' are all driven by strength. L1/L2 suppress the LIFT layer at definition.
            Dim drawLift As Boolean
            Dim washMul As Single
            Dim tintMul As Single
            Dim heightMul As Single

            ' Level1 and Level2 share the case that turns the layer off, and their zero
            ' multipliers also make both lift colors Transparent.
            Select Case strength
                Case DRAVOLIOSurfaceFrameStrength.Level1, DRAVOLIOSurfaceFrameStrength.Level2
                    drawLift = False : washMul = 0.0F : tintMul = 0.0F : heightMul = 1.0F
                Case DRAVOLIOSurfaceFrameStrength.Level3
                    drawLift = True : washMul = 0.28F : tintMul = 0.24F : heightMul = 0.92F
                Case DRAVOLIOSurfaceFrameStrength.Level4
                    drawLift = True : washMul = 0.52F : tintMul = 0.46F : heightMul = 1.0F
                Case DRAVOLIOSurfaceFrameStrength.Level5
                    drawLift = True : washMul = 0.78F : tintMul = 0.72F : heightMul = 1.06F
                Case DRAVOLIOSurfaceFrameStrength.Level6
                    drawLift = True : washMul = 1.0F : tintMul = 1.0F : heightMul = 1.12F
                Case Else
                    drawLift = True : washMul = 1.0F : tintMul = 1.0F : heightMul = 1.12F
            End Select

            ' Draw needs both the palette flag and the strength gate. HeightPx scales only a
            ' positive palette height, so 10 at Level3 gives 9.2, while the 0 set by BuildPalette
            ' stays 0.
            Return New DRAVOLIOSurfaceFrameLiftSpec() With {
        .Draw = palette.DrawLift AndAlso drawLift,
        .TopColor = ScaleAlpha(palette.LiftTopColor, washMul),
        .MidColor = ScaleAlpha(palette.LiftMidColor, tintMul),
        .InsetXPx = palette.LiftInsetXPx,
        .InsetTopPx = palette.LiftInsetTopPx,
        .HeightPx = If(palette.LiftHeightPx > 0.0F, palette.LiftHeightPx * heightMul, 0.0F)
    }
        End Function

        ' BORDER RING: each layer enabled per strength. Line weights widen
        ' with stronger levels so the frame reads as a deliberate composed
        ' weight rather than a hairline ghost. Outer / Inner /
        ' Hairline stay near subtle; Glow reserved for higher strength.
        Friend Shared Function BuildBorder(
            palette As DRAVOLIOSurfaceFrameBorderPalette,
            strength As DRAVOLIOSurfaceFrameStrength
        ) As DRAVOLIOSurfaceFrameBorderSpec

            Dim outerStrokePx As Single
            Dim innerStrokePx As Single
            Dim hairlineStrokePx As Single
            Dim glowStrokePx As Single
            Dim innerInsetPx As Single
            Dim glowAlpha As Byte
            Dim glowBlurSigmaPx As Single
            Dim hairlineAlphaMul As Single
            Dim drawOuter As Boolean
            Dim drawInner As Boolean
            Dim drawHairline As Boolean
            Dim drawGlow As Boolean
            Dim outerColorMul As Single
            Dim innerColorMul As Single
            Dim hairlineColorMul As Single
            Dim glowColorMul As Single
            Dim hairlineAlphaFloor As Integer

            ' Every row grows from Level1 to Level6 in stroke width, inner inset, glow alpha, blur
            ' and hairline floor. Each Draw flag that is not hard-coded False also requires
            ' nonzero alpha in the palette color. Level1 draws only the hairline, Level2 and
            ' Level3 add the outer stroke, and the inner stroke and glow start at Level4.
            Select Case strength
                Case DRAVOLIOSurfaceFrameStrength.Level1
                    outerStrokePx = 0.36F : innerStrokePx = 0.0F : hairlineStrokePx = 0.52F : glowStrokePx = 0.0F
                    innerInsetPx = 0.66F
                    glowAlpha = 0 : glowBlurSigmaPx = 0.0F : hairlineAlphaMul = 0.68F
                    drawOuter = False : drawInner = False : drawHairline = palette.HairlineColor.Alpha > 0 : drawGlow = False
                    outerColorMul = 0.0F : innerColorMul = 0.0F : hairlineColorMul = 0.46F : glowColorMul = 0.0F
                    hairlineAlphaFloor = 6
                Case DRAVOLIOSurfaceFrameStrength.Level2
                    outerStrokePx = 0.48F : innerStrokePx = 0.0F : hairlineStrokePx = 0.62F : glowStrokePx = 0.0F
                    innerInsetPx = 0.78F
                    glowAlpha = 0 : glowBlurSigmaPx = 0.0F : hairlineAlphaMul = 0.82F
                    drawOuter = palette.OuterColor.Alpha > 0 : drawInner = False : drawHairline = palette.HairlineColor.Alpha > 0 : drawGlow = False
                    outerColorMul = 0.3F : innerColorMul = 0.0F : hairlineColorMul = 0.62F : glowColorMul = 0.0F
                    hairlineAlphaFloor = 12
                Case DRAVOLIOSurfaceFrameStrength.Level3
                    outerStrokePx = 0.62F : innerStrokePx = 0.0F : hairlineStrokePx = 0.74F : glowStrokePx = 0.0F
                    innerInsetPx = 0.9F
                    glowAlpha = 0 : glowBlurSigmaPx = 0.0F : hairlineAlphaMul = 0.96F
                    drawOuter = palette.OuterColor.Alpha > 0 : drawInner = False : drawHairline = palette.HairlineColor.Alpha > 0 : drawGlow = False
                    outerColorMul = 0.52F : innerColorMul = 0.0F : hairlineColorMul = 0.8F : glowColorMul = 0.0F
                    hairlineAlphaFloor = 18
                Case DRAVOLIOSurfaceFrameStrength.Level4
                    outerStrokePx = 0.78F : innerStrokePx = 0.52F : hairlineStrokePx = 0.9F : glowStrokePx = 0.64F
                    innerInsetPx = 1.02F
                    glowAlpha = 3 : glowBlurSigmaPx = 0.56F : hairlineAlphaMul = 1.08F
                    drawOuter = palette.OuterColor.Alpha > 0 : drawInner = palette.InnerColor.Alpha > 0 : drawHairline = palette.HairlineColor.Alpha > 0 : drawGlow = palette.GlowColor.Alpha > 0
                    outerColorMul = 0.82F : innerColorMul = 0.68F : hairlineColorMul = 0.96F : glowColorMul = 0.42F
                    hairlineAlphaFloor = 26
                Case DRAVOLIOSurfaceFrameStrength.Level5
                    outerStrokePx = 0.92F : innerStrokePx = 0.66F : hairlineStrokePx = 1.0F : glowStrokePx = 0.82F
                    innerInsetPx = 1.12F
                    glowAlpha = 7 : glowBlurSigmaPx = 0.74F : hairlineAlphaMul = 1.18F
                    drawOuter = palette.OuterColor.Alpha > 0 : drawInner = palette.InnerColor.Alpha > 0 : drawHairline = palette.HairlineColor.Alpha > 0 : drawGlow = palette.GlowColor.Alpha > 0
                    outerColorMul = 1.0F : innerColorMul = 0.9F : hairlineColorMul = 1.06F : glowColorMul = 0.72F
                    hairlineAlphaFloor = 34
                ' Holds the Level6 row and also catches any unlisted strength value.
                Case Else
                    outerStrokePx = 1.08F : innerStrokePx = 0.78F : hairlineStrokePx = 1.1F : glowStrokePx = 0.98F
                    innerInsetPx = 1.22F
                    glowAlpha = 12 : glowBlurSigmaPx = 0.96F : hairlineAlphaMul = 1.3F
                    drawOuter = palette.OuterColor.Alpha > 0 : drawInner = palette.InnerColor.Alpha > 0 : drawHairline = palette.HairlineColor.Alpha > 0 : drawGlow = palette.GlowColor.Alpha > 0
                    outerColorMul = 1.18F : innerColorMul = 1.12F : hairlineColorMul = 1.18F : glowColorMul = 1.0F
                    hairlineAlphaFloor = 46
            End Select

            ' HAIRLINE alpha grows with strength (multiplier 0.68..1.3).
            ' Final = clamp(base * mul, alphaFloor, 255).
            Dim hairlineAlphaScaled As Integer = CInt(palette.HairlineColor.Alpha * hairlineAlphaMul)
            ' CInt rounds to the nearest whole number, with ties going to even. At Level5 a
            ' hairline alpha of 40 gives 47.2, rounded to 47, which is above the floor of 34 and
            ' stays 47. At Level1 an alpha of 5 gives 3.4, rounded to 3, and the floor raises it
            ' to 6. An alpha of 230 at Level6 gives 299, capped at 255.
            If hairlineAlphaScaled < 0 Then hairlineAlphaScaled = 0
            If hairlineAlphaScaled > 255 Then hairlineAlphaScaled = 255

            ' Multipliers above 1 raise alpha, so outer alpha 52 at Level6 becomes 61.36, rounded
            ' to 61. Widths and insets are in unscaled units here;
            ' DRAVOLIOSurfaceFramePainter.ScaleBorderSpec multiplies them by dpi before painting.
            Return New DRAVOLIOSurfaceFrameBorderSpec() With {
        .OuterColor = ScaleAlpha(palette.OuterColor, outerColorMul),
        .InnerColor = ScaleAlpha(palette.InnerColor, innerColorMul),
        .HairlineColor = ScaleAlpha(palette.HairlineColor, hairlineColorMul),
        .GlowColor = ScaleAlpha(palette.GlowColor, glowColorMul),
        .OuterStrokePx = outerStrokePx,
        .InnerStrokePx = innerStrokePx,
        .HairlineStrokePx = hairlineStrokePx,
        .GlowStrokePx = glowStrokePx,
        .InnerInsetPx = innerInsetPx,
        .HairlineAlpha = CByte(Math.Min(255, Math.Max(hairlineAlphaFloor, hairlineAlphaScaled))),
        .GlowAlpha = glowAlpha,
        .GlowBlurSigmaPx = glowBlurSigmaPx,
        .DrawOuter = drawOuter,
        .DrawInner = drawInner,
        .DrawHairline = drawHairline,
        .DrawGlow = drawGlow
    }
        End Function

        ' ── Alpha scaling helpers ────────────────────────────────────────────

        Private Shared Function ApplyOpacity(
            palette As DRAVOLIOSurfaceFramePalette,
            opacity As Single
        ) As DRAVOLIOSurfaceFramePalette

            ' NaN and infinity become 0, which makes every palette color transparent instead of
            ' throwing, and the clamp to 0..1 means opacity can only lower alpha.
            opacity = Clamp01(opacity)

            palette.TopColor = ScaleAlpha(palette.TopColor, opacity)
            palette.MidColor = ScaleAlpha(palette.MidColor, opacity)
            palette.BottomColor = ScaleAlpha(palette.BottomColor, opacity)
            palette.WashColor = ScaleAlpha(palette.WashColor, opacity)
            palette.ColdTintAlpha = ScaleByte(palette.ColdTintAlpha, opacity)
            palette.LiftTopColor = ScaleAlpha(palette.LiftTopColor, opacity)
            palette.LiftMidColor = ScaleAlpha(palette.LiftMidColor, opacity)
            ' The border is rebuilt as a new palette object holding the scaled colors, instead of
            ' assigning into the members of palette.Border.
            palette.Border = New DRAVOLIOSurfaceFrameBorderPalette() With {
        .OuterColor = ScaleAlpha(palette.Border.OuterColor, opacity),
        .InnerColor = ScaleAlpha(palette.Border.InnerColor, opacity),
        .HairlineColor = ScaleAlpha(palette.Border.HairlineColor, opacity),
        .GlowColor = ScaleAlpha(palette.Border.GlowColor, opacity)}

            Return palette
        End Function

        ''' <summary>
        ''' A multiplier of 0 or less returns SKColors.Transparent outright. Otherwise alpha times
        ''' mul is rounded by CInt and clamped to 0..255, so alpha 255 at opacity 0.5 gives 127.5,
        ''' which rounds to the even 128.
        ''' </summary>
        Private Shared Function ScaleAlpha(color As SkiaSharp.SKColor, mul As Single) As SkiaSharp.SKColor
            If mul <= 0.0F Then Return SkiaSharp.SKColors.Transparent
            Dim a As Integer = CInt(color.Alpha * mul)
            a = Math.Max(0, Math.Min(255, a))
            Return ColorMath.WithAlpha(color, CByte(a))
        End Function

        ''' <summary>
        ''' Applies the same rounding and clamping as ScaleAlpha to a bare byte; it is used for
        ''' ColdTintAlpha.
        ''' </summary>
        Private Shared Function ScaleByte(value As Byte, mul As Single) As Byte
            If mul <= 0.0F Then Return 0
            Dim v As Integer = CInt(value * mul)
            v = Math.Max(0, Math.Min(255, v))
            Return CByte(v)
        End Function

        ''' <summary>
        ''' Non-finite and negative input map to 0, and anything above 1 maps to 1.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

    End Class

End Namespace
