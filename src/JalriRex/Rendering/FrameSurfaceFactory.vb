Option Strict On
Option Explicit On

Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Turns a surface theme into a full draw spec. Strength runs upward from Level1, the weakest.
    ''' Case Else in each table is the strongest setting and also catches any value above Level5.
    ''' </summary>
    Friend NotInheritable Class FrameSurfaceFactory

        ''' <summary>
        ''' The only constructor is private and every member is Shared, so the class is used only
        ''' through its static functions and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the palette from the theme, scales its alphas by opacity, then runs the result
        ''' through the three strength tables. Body and lift share surfaceStrength while the border
        ''' uses borderStrength, so the fill and the frame can sit at different levels. Omitting
        ''' both arguments selects Level5, not the stronger Case Else row.
        ''' </summary>
        Public Shared Function Build(surfaceTheme As IFrameSurfaceTheme,
                                     Optional surfaceStrength As FrameSurfaceStrength = FrameSurfaceStrength.Level5,
                                     Optional borderStrength As FrameSurfaceStrength = FrameSurfaceStrength.Level5,
                                     Optional opacity As Single = 1.0F) As FrameSurfaceSpec
            ' The null check comes before BuildPalette, which reads many properties of the theme.
            If surfaceTheme Is Nothing Then
                Throw New ArgumentNullException(NameOf(surfaceTheme))
            End If

            Dim palette = BuildPalette(surfaceTheme)
            ' Opacity is applied before the strength tables, so the two multiply. An outer alpha
            ' of 52 at opacity 0.5 becomes 26, and Case Else's 1.18 then gives 31.
            palette = ApplyOpacity(palette, opacity)

            ' BuildBorder's Draw flags test the alphas of this palette after opacity has been
            ' applied. An opacity of 0 therefore turns off every border ring as well as making
            ' every color transparent.
            Return New FrameSurfaceSpec With {
                .Body = BuildBody(palette, surfaceStrength),
                .Lift = BuildLift(palette, surfaceStrength),
                .Border = BuildBorder(palette.Border, borderStrength)
            }
        End Function

        ''' <summary>
        ''' Each base color from the theme is adjusted by one or two Mix calls, and each call takes
        ''' the previous result. Changing the order of the calls for a color changes the outcome.
        ''' The weights used stay between 0.02 and 0.1.
        ''' </summary>
        Private Shared Function BuildPalette(surfaceTheme As IFrameSurfaceTheme) As FrameSurfacePalette
            Dim topColor = surfaceTheme.SurfaceTop
            Dim midColor = surfaceTheme.SurfaceMid
            Dim bottomColor = surfaceTheme.SurfaceBot
            Dim washColor = surfaceTheme.MaterialWash
            Dim hairlineColor = surfaceTheme.BorderHairline

            topColor = ColorMath.Mix(topColor, surfaceTheme.FallbackFill, 0.06F)
            topColor = ColorMath.Mix(topColor, surfaceTheme.ColdTint, 0.08F)
            ' midColor is finished on this line and the next before the outer and inner rings mix
            ' it in. Moving these two mixes below the ring lines would change the ring colors.
            midColor = ColorMath.Mix(midColor, surfaceTheme.FallbackFill, 0.04F)
            midColor = ColorMath.Mix(midColor, surfaceTheme.MaterialWash, 0.06F)
            ' The bottom color is mixed with the result of TowardBlack applied to itself, so no
            ' other theme color enters this step.
            bottomColor = ColorMath.Mix(bottomColor, ColorMath.TowardBlack(bottomColor, 0.025F), 0.03F)
            bottomColor = ColorMath.Mix(bottomColor, surfaceTheme.ColdTint, 0.02F)
            washColor = ColorMath.Mix(washColor, surfaceTheme.ColdTint, 0.08F)
            ' The hairline takes part of BorderAccent, the same color that becomes GlowColor
            ' unmixed.
            hairlineColor = ColorMath.Mix(hairlineColor, surfaceTheme.BorderAccent, 0.1F)

            ' The outer and inner rings get fixed alphas of 52 and 12, whatever alpha the theme's
            ' border colors carry.
            Dim outer = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderOuter, midColor, 0.04F), 52.0F)
            ' The inner ring uses twice the mid-color weight of the outer ring, 0.08 against 0.04.
            ' Both rings use MixLinear rather than Mix.
            Dim inner = ColorMath.WithAlpha(ColorMath.MixLinear(surfaceTheme.BorderInner, midColor, 0.08F), 12.0F)

            ' LiftHeightPx of 0 leaves the lift height to DrawLift's automatic sizing. BuildLift's
            ' height multiplier only applies to a positive height.
            Return New FrameSurfacePalette With {
                .TopColor = topColor,
                .MidColor = midColor,
                .BottomColor = bottomColor,
                .WashColor = washColor,
                .DrawColdTint = True,
                .ColdTintColor = surfaceTheme.ColdTint,
                .ColdTintAlpha = 18,
                .DrawLift = True,
                .LiftTopColor = surfaceTheme.TopLift,
                .LiftMidColor = surfaceTheme.ColdTint,
                .LiftInsetXPx = 5.0F,
                .LiftInsetTopPx = 2.0F,
                .LiftHeightPx = 0.0F,
                .Border = New FrameSurfaceBorderPalette With {
                    .OuterColor = outer,
                    .InnerColor = inner,
                    .HairlineColor = hairlineColor,
                    .GlowColor = surfaceTheme.BorderAccent
                }
            }
        End Function

        ''' <summary>
        ''' Level1 removes the wash and turns the cold tint off. Higher levels scale both by their
        ''' multiplier.
        ''' </summary>
        Friend Shared Function BuildBody(palette As FrameSurfacePalette,
                                         strength As FrameSurfaceStrength) As FrameSurfaceBodySpec
            ' Each level sets one multiplier for the wash and one for the cold tint. The two
            ' values differ only at Level2 and Level3.
            Dim washMul As Single
            Dim coldTintMul As Single

            Select Case strength
                Case FrameSurfaceStrength.Level1
                    washMul = 0.0F
                    coldTintMul = 0.0F
                Case FrameSurfaceStrength.Level2
                    washMul = 0.18F
                    coldTintMul = 0.2F
                Case FrameSurfaceStrength.Level3
                    washMul = 0.38F
                    coldTintMul = 0.42F
                Case FrameSurfaceStrength.Level4
                    washMul = 0.62F
                    coldTintMul = 0.62F
                Case FrameSurfaceStrength.Level5
                    washMul = 0.84F
                    coldTintMul = 0.84F
                Case Else
                    washMul = 1.0F
                    coldTintMul = 1.0F
            End Select

            ' Top, mid and bottom colors are not scaled by strength; only opacity has touched
            ' them. The cold tint byte is scaled twice, first by opacity and then by the level. At
            ' opacity 1 the value 18 becomes 15 at Level5 (15.12) and 4 at Level2 (3.6).
            ' DrawColdTint depends on the multiplier alone, so among these rows only Level1 clears
            ' it, even when opacity has already brought ColdTintAlpha to 0.
            Return New FrameSurfaceBodySpec With {
                .TopColor = palette.TopColor,
                .MidColor = palette.MidColor,
                .BottomColor = palette.BottomColor,
                .WashColor = ScaleAlpha(palette.WashColor, washMul),
                .DrawColdTint = palette.DrawColdTint AndAlso coldTintMul > 0.001F,
                .ColdTintColor = palette.ColdTintColor,
                .ColdTintAlpha = ScaleByte(palette.ColdTintAlpha, coldTintMul)
            }
        End Function

        ''' <summary>
        ''' Level1 and Level2 draw no lift. From Level3 up, the lift colors' alphas are scaled by
        ''' the level's multipliers.
        ''' </summary>
        Friend Shared Function BuildLift(palette As FrameSurfacePalette,
                                         strength As FrameSurfaceStrength) As FrameSurfaceLiftSpec
            ' The height multiplier is only a worked factor when the palette height is positive.
            ' For example, 10 px at Level3 gives 9.2 px and at Case Else gives 11.2 px.
            Dim draw As Boolean
            Dim topColorMul As Single
            Dim midColorMul As Single
            Dim heightMul As Single

            Select Case strength
                ' Level1 and Level2 share one row. Their zero color multipliers make ScaleAlpha
                ' return transparent lift colors as well as clearing Draw.
                Case FrameSurfaceStrength.Level1, FrameSurfaceStrength.Level2
                    draw = False
                    topColorMul = 0.0F
                    midColorMul = 0.0F
                    heightMul = 1.0F
                Case FrameSurfaceStrength.Level3
                    draw = True
                    topColorMul = 0.28F
                    midColorMul = 0.24F
                    heightMul = 0.92F
                Case FrameSurfaceStrength.Level4
                    draw = True
                    topColorMul = 0.52F
                    midColorMul = 0.46F
                    heightMul = 1.0F
                Case FrameSurfaceStrength.Level5
                    draw = True
                    topColorMul = 0.78F
                    midColorMul = 0.72F
                    heightMul = 1.06F
                Case Else
                    draw = True
                    topColorMul = 1.0F
                    midColorMul = 1.0F
                    heightMul = 1.12F
            End Select

            ' Draw needs both palette.DrawLift and the level's flag. BuildPalette always sets
            ' DrawLift to True, so the level decides. A lift top alpha of 200 becomes 56 at Level3
            ' and 156 at Level5.
            Return New FrameSurfaceLiftSpec With {
                .Draw = palette.DrawLift AndAlso draw,
                .TopColor = ScaleAlpha(palette.LiftTopColor, topColorMul),
                .MidColor = ScaleAlpha(palette.LiftMidColor, midColorMul),
                .InsetXPx = palette.LiftInsetXPx,
                .InsetTopPx = palette.LiftInsetTopPx,
                .HeightPx = If(palette.LiftHeightPx > 0.0F, palette.LiftHeightPx * heightMul, 0.0F)
            }
        End Function

        ''' <summary>
        ''' Stroke widths and insets in this table are at 100% scale; ScaleBorderSpec multiplies
        ''' them by DPI before drawing. The inner stroke and glow are enabled only from Level4 up.
        ''' Level1 also drops the outer stroke, leaving only the hairline.
        ''' </summary>
        Friend Shared Function BuildBorder(palette As FrameSurfaceBorderPalette,
                                           strength As FrameSurfaceStrength) As FrameSurfaceBorderSpec
            ' Every branch of the Select assigns all seventeen of these locals. A new level row
            ' must set each one too.
            Dim outerStroke As Single
            Dim innerStroke As Single
            Dim hairlineStroke As Single
            Dim glowStroke As Single
            Dim innerInset As Single
            Dim glowAlpha As Byte
            Dim glowSigma As Single
            Dim hairlineMul As Single
            Dim hairlineMinAlpha As Integer
            Dim drawOuter As Boolean
            Dim drawInner As Boolean
            Dim drawHairline As Boolean
            Dim drawGlow As Boolean
            Dim outerMul As Single
            Dim innerMul As Single
            Dim hairlineColorMul As Single
            Dim glowColorMul As Single

            Select Case strength
                Case FrameSurfaceStrength.Level1
                    ' Level1 still fills in stroke widths and the inner inset for rings it
                    ' switches off. Its outerMul of 0 also makes the outer color fully
                    ' transparent.
                    outerStroke = 0.36F
                    innerStroke = 0.0F
                    hairlineStroke = 0.52F
                    glowStroke = 0.0F
                    innerInset = 0.66F
                    glowAlpha = 0
                    glowSigma = 0.0F
                    hairlineMul = 0.68F
                    hairlineMinAlpha = 6
                    drawOuter = False
                    drawInner = False
                    ' Each ring is enabled only when its palette color has some alpha, so a
                    ' transparent theme color switches that ring off at every level.
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = False
                    outerMul = 0.0F
                    innerMul = 0.0F
                    hairlineColorMul = 0.46F
                    glowColorMul = 0.0F
                Case FrameSurfaceStrength.Level2
                    outerStroke = 0.48F
                    innerStroke = 0.0F
                    hairlineStroke = 0.62F
                    glowStroke = 0.0F
                    innerInset = 0.78F
                    glowAlpha = 0
                    glowSigma = 0.0F
                    hairlineMul = 0.82F
                    hairlineMinAlpha = 12
                    ' At opacity 1 the outer alpha, fixed at 52 in the palette, becomes 16 here
                    ' (52 × 0.3 = 15.6). It stays 52 at Level5 and becomes 61 in Case Else.
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = False
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = False
                    outerMul = 0.3F
                    innerMul = 0.0F
                    hairlineColorMul = 0.62F
                    glowColorMul = 0.0F
                Case FrameSurfaceStrength.Level3
                    outerStroke = 0.62F
                    innerStroke = 0.0F
                    hairlineStroke = 0.74F
                    glowStroke = 0.0F
                    innerInset = 0.9F
                    glowAlpha = 0
                    glowSigma = 0.0F
                    hairlineMul = 0.96F
                    hairlineMinAlpha = 18
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = False
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = False
                    outerMul = 0.52F
                    innerMul = 0.0F
                    hairlineColorMul = 0.8F
                    glowColorMul = 0.0F
                Case FrameSurfaceStrength.Level4
                    outerStroke = 0.78F
                    innerStroke = 0.52F
                    hairlineStroke = 0.9F
                    glowStroke = 0.64F
                    innerInset = 1.02F
                    ' The glow alpha is 0 below Level4, and the painter skips the glow whenever
                    ' GlowAlpha is 0.
                    glowAlpha = 3
                    glowSigma = 0.56F
                    hairlineMul = 1.08F
                    hairlineMinAlpha = 26
                    drawOuter = palette.OuterColor.Alpha > 0
                    ' At opacity 1 the inner alpha of 12 becomes 8 at Level4 (8.16), 11 at Level5
                    ' (10.8) and 13 in Case Else (13.44).
                    drawInner = palette.InnerColor.Alpha > 0
                    drawHairline = palette.HairlineColor.Alpha > 0
                    ' The glow flag tests the accent color after opacity. The glow color's alpha
                    ' is scaled by glowColorMul, which is separate from the fixed GlowAlpha byte
                    ' set per level.
                    drawGlow = palette.GlowColor.Alpha > 0
                    outerMul = 0.82F
                    innerMul = 0.68F
                    hairlineColorMul = 0.96F
                    glowColorMul = 0.42F
                Case FrameSurfaceStrength.Level5
                    outerStroke = 0.92F
                    innerStroke = 0.66F
                    hairlineStroke = 1.0F
                    glowStroke = 0.82F
                    innerInset = 1.12F
                    glowAlpha = 7
                    glowSigma = 0.74F
                    hairlineMul = 1.18F
                    hairlineMinAlpha = 34
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = palette.InnerColor.Alpha > 0
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = palette.GlowColor.Alpha > 0
                    outerMul = 1.0F
                    innerMul = 0.9F
                    hairlineColorMul = 1.06F
                    glowColorMul = 0.72F
                ' The multipliers in this row go above 1, so scaled alphas can pass 255 until
                ' ScaleAlpha clamps them.
                Case Else
                    outerStroke = 1.08F
                    innerStroke = 0.78F
                    hairlineStroke = 1.1F
                    glowStroke = 0.98F
                    innerInset = 1.22F
                    glowAlpha = 12
                    glowSigma = 0.96F
                    hairlineMul = 1.3F
                    hairlineMinAlpha = 46
                    drawOuter = palette.OuterColor.Alpha > 0
                    drawInner = palette.InnerColor.Alpha > 0
                    drawHairline = palette.HairlineColor.Alpha > 0
                    drawGlow = palette.GlowColor.Alpha > 0
                    outerMul = 1.18F
                    innerMul = 1.12F
                    hairlineColorMul = 1.18F
                    glowColorMul = 1.0F
            End Select

            ' After scaling, the hairline alpha is raised to the level's minimum. A palette alpha
            ' of 20 at Level5 gives 20 × 1.18 = 23.6, rounded to 24, then lifted to 34.
            Dim hairlineAlpha = CInt(Math.Round(palette.HairlineColor.Alpha * hairlineMul))
            ' The upper clamp matters because hairlineMul reaches 1.3. A palette alpha of 240
            ' gives 312 here and ends at 255.
            hairlineAlpha = Math.Max(0, Math.Min(255, hairlineAlpha))

            ' HairlineColor's alpha uses hairlineColorMul, while HairlineAlpha uses hairlineMul
            ' plus the minimum, so the spec carries two separate hairline alphas. The minimum
            ' applies even when DrawHairline is False, so HairlineAlpha is never below the level's
            ' hairlineMinAlpha.
            Return New FrameSurfaceBorderSpec With {
                .OuterColor = ScaleAlpha(palette.OuterColor, outerMul),
                .InnerColor = ScaleAlpha(palette.InnerColor, innerMul),
                .HairlineColor = ScaleAlpha(palette.HairlineColor, hairlineColorMul),
                .GlowColor = ScaleAlpha(palette.GlowColor, glowColorMul),
                .OuterStrokePx = outerStroke,
                .InnerStrokePx = innerStroke,
                .HairlineStrokePx = hairlineStroke,
                .GlowStrokePx = glowStroke,
                .InnerInsetPx = innerInset,
                .HairlineAlpha = CByte(Math.Min(255, Math.Max(hairlineMinAlpha, hairlineAlpha))),
                .GlowAlpha = glowAlpha,
                .GlowBlurSigmaPx = glowSigma,
                .DrawOuter = drawOuter,
                .DrawInner = drawInner,
                .DrawHairline = drawHairline,
                .DrawGlow = drawGlow
            }
        End Function

        ''' <summary>
        ''' Scales the alpha of every color in the palette by the clamped opacity. Flags, insets and
        ''' the lift height pass through unchanged.
        ''' </summary>
        Private Shared Function ApplyOpacity(palette As FrameSurfacePalette,
                                             opacity As Single) As FrameSurfacePalette
            ' Opacity of NaN or either infinity clamps to 0, which makes every palette color fully
            ' transparent. Positive infinity also gives 0, not 1.
            opacity = Clamp01(opacity)
            palette.TopColor = ScaleAlpha(palette.TopColor, opacity)
            palette.MidColor = ScaleAlpha(palette.MidColor, opacity)
            palette.BottomColor = ScaleAlpha(palette.BottomColor, opacity)
            palette.WashColor = ScaleAlpha(palette.WashColor, opacity)
            ' The cold tint keeps its color unchanged; its opacity lives in ColdTintAlpha, so that
            ' byte is scaled instead.
            palette.ColdTintAlpha = ScaleByte(palette.ColdTintAlpha, opacity)
            palette.LiftTopColor = ScaleAlpha(palette.LiftTopColor, opacity)
            palette.LiftMidColor = ScaleAlpha(palette.LiftMidColor, opacity)
            ' The border is replaced by a new FrameSurfaceBorderPalette built from the four scaled
            ' colors of the old one.
            palette.Border = New FrameSurfaceBorderPalette With {
                .OuterColor = ScaleAlpha(palette.Border.OuterColor, opacity),
                .InnerColor = ScaleAlpha(palette.Border.InnerColor, opacity),
                .HairlineColor = ScaleAlpha(palette.Border.HairlineColor, opacity),
                .GlowColor = ScaleAlpha(palette.Border.GlowColor, opacity)
            }
            ' Build reassigns its palette variable from this return value before the strength
            ' tables run.
            Return palette
        End Function

        ''' <summary>
        ''' Only the alpha changes for any positive multiplier, and the RGB channels are kept
        ''' through WithAlpha.
        ''' </summary>
        Private Shared Function ScaleAlpha(color As SKColor, mul As Single) As SKColor
            ' A zero or negative multiplier returns plain transparent, dropping the RGB as well as
            ' the alpha.
            If mul <= 0.0F Then Return SKColors.Transparent
            ' Math.Round with no mode rounds halves to even. An alpha of 13 at 0.5 gives 6.5 and
            ' becomes 6, while 15 gives 7.5 and becomes 8.
            Dim a As Integer = CInt(Math.Round(color.Alpha * mul))
            ' Multipliers above 1 can push alpha past 255. For example, 240 × 1.18 = 283 is
            ' clamped to 255.
            a = Math.Max(0, Math.Min(255, a))
            ' The clamp keeps the value within 0 to 255; CByte throws OverflowException for
            ' anything outside that range.
            Return ColorMath.WithAlpha(color, CByte(a))
        End Function

        ''' <summary>
        ''' The byte counterpart of ScaleAlpha, used for ColdTintAlpha because it is a bare byte
        ''' rather than a color. It uses the same halves-to-even rounding and the same clamp.
        ''' </summary>
        Private Shared Function ScaleByte(value As Byte, mul As Single) As Byte
            If mul <= 0.0F Then Return 0
            Dim result As Integer = CInt(Math.Round(value * mul))
            result = Math.Max(0, Math.Min(255, result))
            Return CByte(result)
        End Function

        ''' <summary>
        ''' The NaN test comes first because every comparison with NaN is False. Without it, NaN
        ''' would pass both range checks and be returned unchanged.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

    End Class

End Namespace
