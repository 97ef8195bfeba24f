Imports SkiaSharp

Namespace JalriRex.Values

    ''' <summary>
    ''' This file provides color transformation and comparison helpers
    ''' built on top of SkiaSharp's SKColor.
    ''' 
    ''' Design goals:
    ''' - Keep SKColor as the single color model.
    ''' - Avoid method-extension complexity by exposing plain shared methods.
    ''' - Provide reliable conversions to HSL, HSV and Oklab-based spaces.
    ''' - Support perceptual mixing (especially via Oklab/Oklch) so theme interpolation can be smoother than sRGB mixing.
    ''' - Provide readable, explicit names for tinting, shading, and contrast-based choices.
    ''' 
    ''' Typical usage pattern:
    ''' - Use for UI state tinting, hover highlights, borders, dividers, and disabled text.
    ''' - Use *Linear variants when perfect energy-correct linear RGB blending is desired.
    ''' - Use *Perceptual variants (Oklab/Oklch) when transitioning between states or theme palettes.
    ''' </summary>
    Friend NotInheritable Class ColorMath
        ''' <summary>
        ''' Only shared members exist, so instances cannot be created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Clamps a floating-point value to the inclusive [0, 1] range.
        ''' </summary>
        Private Shared Function Clamp01(ByVal t As Single) As Single
            ' NaN and infinities map to 0, so a bad interpolation factor selects the first color.
            If Single.IsNaN(t) OrElse Single.IsInfinity(t) Then Return 0F
            If t < 0F Then Return 0F
            If t > 1F Then Return 1F
            Return t
        End Function

        ''' <summary>
        ''' Clamps a floating-point value to the inclusive [-1, 1] range.
        ''' </summary>
        Private Shared Function ClampSigned1(ByVal t As Single) As Single
            If Single.IsNaN(t) OrElse Single.IsInfinity(t) Then Return 0F
            If t < -1F Then Return -1F
            If t > 1F Then Return 1F
            Return t
        End Function

        ''' <summary>
        ''' Clamps an integer value to [0, 255] and returns a byte.
        ''' </summary>
        Private Shared Function ClampByte(ByVal v As Integer) As Byte
            If v <= 0 Then Return 0
            If v >= 255 Then Return 255
            Return CByte(v)
        End Function

        ''' <summary>
        ''' Converts a floating-point channel value (0..255 scale) to byte with rounding and clamping.
        ''' </summary>
        Private Shared Function ToByteClamped(ByVal v As Single) As Byte
            ' Math.Round rounds halves to even by default, so 127.5 gives 128 and 128.5 also gives
            ' 128.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0
            If v <= 0F Then Return 0
            If v >= 255F Then Return 255
            Return CByte(Math.Round(v))
        End Function

        ''' <summary>
        ''' Converts a byte channel to normalized [0, 1].
        ''' </summary>
        Private Shared Function ToUnit(ByVal v As Byte) As Single
            Return CSng(v) / 255F
        End Function

        ''' <summary>
        ''' Linear interpolation helper.
        ''' </summary>
        Private Shared Function Lerp(ByVal a As Single, ByVal b As Single, ByVal t As Single) As Single
            Return a + ((b - a) * t)
        End Function

        ''' <summary>
        ''' Wraps arbitrary fractional input into [0, 1).
        ''' </summary>
        Private Shared Function Repeat01(ByVal v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0F

            ' Subtracting the floor moves any finite value into one turn. For example, -0.25
            ' becomes -0.25 - (-1) = 0.75 and 2.3 becomes 0.3.
            v -= CSng(Math.Floor(v))
            If v < 0F Then v += 1F
            Return v
        End Function

        ''' <summary>
        ''' Cube root that is valid for negative and positive values.
        ''' </summary>
        Private Shared Function SafeCubeRoot(ByVal x As Double) As Double
            ' Math.Pow returns NaN for a negative base with a fractional exponent, so the sign is
            ' split off and restored around the root.
            If x = 0R Then Return 0R
            If x > 0R Then Return Math.Pow(x, 1.0R / 3.0R)
            Return -Math.Pow(-x, 1.0R / 3.0R)
        End Function

        ''' <summary>
        ''' Normalizes degrees to [0, 360).
        ''' </summary>
        Private Shared Function ClampHueDegrees(ByVal h As Single) As Single
            If Single.IsNaN(h) OrElse Single.IsInfinity(h) Then Return 0F

            ' VB Mod on Single keeps the sign of the dividend, so -30 Mod 360 is -30, which the
            ' next line lifts to 330. 725 becomes 5.
            Dim v As Single = h Mod 360F
            If v < 0F Then v += 360F
            Return v
        End Function

        ''' <summary>
        ''' Converts sRGB transfer encoded value to linear-light space.
        ''' </summary>
        Private Shared Function SrgbToLinear(ByVal x As Single) As Single
            x = Clamp01(x)
            ' Standard sRGB decoding. An encoded 0.5 becomes a linear value of about 0.214.
            If x <= 0.04045F Then
                Return x / 12.92F
            Else
                Return CSng(Math.Pow(CDbl((x + 0.055F) / 1.055F), 2.4F))
            End If
        End Function

        ''' <summary>
        ''' Converts linear-light value to sRGB transfer encoded space.
        ''' </summary>
        Private Shared Function LinearToSrgb(ByVal x As Single) As Single
            x = Clamp01(x)
            ' This threshold is the decoding threshold 0.04045 divided by 12.92, so the two curves
            ' meet.
            If x <= 0.0031308F Then
                Return 12.92F * x
            Else
                Return 1.055F * CSng(Math.Pow(CDbl(x), 1.0R / 2.4R)) - 0.055F
            End If
        End Function

        ''' <summary>
        ''' H here is a fraction of a full turn in [0, 1), not degrees as in HsvColor and
        ''' OklchColor. A value of 0.5 means 180 degrees.
        ''' </summary>
        Private Structure HslColor
            Public H As Single
            Public S As Single
            Public L As Single

            Public Sub New(ByVal h As Single, ByVal s As Single, ByVal l As Single)
                Me.H = Repeat01(h)
                Me.S = Clamp01(s)
                Me.L = Clamp01(l)
            End Sub
        End Structure

        ''' <summary>
        ''' Converts an SKColor into HSL.
        ''' </summary>
        Private Shared Function RgbToHsl(ByVal c As SKColor) As HslColor
            Dim r As Single = ToUnit(c.Red)
            Dim g As Single = ToUnit(c.Green)
            Dim b As Single = ToUnit(c.Blue)

            Dim max As Single = Math.Max(r, Math.Max(g, b))
            Dim min As Single = Math.Min(r, Math.Min(g, b))
            Dim d As Single = max - min

            Dim h As Single = 0F
            Dim l As Single = (max + min) * 0.5F
            Dim s As Single = 0F

            ' Grays skip the hue and saturation math and keep h = 0 and s = 0, which avoids
            ' dividing by a zero spread.
            If d > 0.00001F Then
                ' Lightness picks the denominator. Pure red has l = 0.5, so s = 1 / (2 - 1 - 0) =
                ' 1.
                If l < 0.5F Then
                    s = d / (max + min)
                Else
                    s = d / (2F - max - min)
                End If

                ' Exact equality works because max is always one of r, g or b. When two channels
                ' tie, the earlier branch wins.
                If max = r Then
                    h = (g - b) / d
                    ' Adding a full sixth-turn cycle keeps the hue non-negative when red is the
                    ' maximum. Magenta (1, 0, 1) gives -1 + 6 = 5, so 5 / 6 of a turn, or 300
                    ' degrees.
                    If g < b Then h += 6F
                ElseIf max = g Then
                    h = ((b - r) / d) + 2F
                Else
                    h = ((r - g) / d) + 4F
                End If

                h /= 6F
            End If

            Return New HslColor(h, s, l)
        End Function

        ''' <summary>
        ''' HSL channel conversion helper.
        ''' </summary>
        Private Shared Function HueToRgb(ByVal p As Single, ByVal q As Single, ByVal t As Single) As Single
            ' The offsets of plus or minus 1/3 from HslToRgb can leave [0, 1), so t is wrapped
            ' first.
            t = Repeat01(t)

            If t < 1F / 6F Then Return p + ((q - p) * 6F * t)
            If t < 1F / 2F Then Return q
            If t < 2F / 3F Then Return p + ((q - p) * (2F / 3F - t) * 6F)
            Return p
        End Function

        ''' <summary>
        ''' Converts HSL values into SKColor.
        ''' </summary>
        Private Shared Function HslToRgb(ByVal hsl As HslColor, ByVal alpha As Byte) As SKColor
            Dim h As Single = Repeat01(hsl.H)
            Dim s As Single = Clamp01(hsl.S)
            Dim l As Single = Clamp01(hsl.L)

            Dim rf As Single
            Dim gf As Single
            Dim bf As Single

            If s <= 0.00001F Then
                rf = l
                gf = l
                bf = l
            Else
                ' For l = 0.5 and s = 1 this gives q = 1 and p = 0, so the channels swing across
                ' the full range.
                Dim q As Single = If(l < 0.5F, l * (1F + s), l + s - (l * s))
                Dim p As Single = (2F * l) - q
                ' Red and blue sample the same curve a third of a turn ahead of and behind green.
                rf = HueToRgb(p, q, h + (1F / 3F))
                gf = HueToRgb(p, q, h)
                bf = HueToRgb(p, q, h - (1F / 3F))
            End If

            ' Alpha is passed through untouched, and HSL only rebuilds RGB.
            Return New SKColor(ToByteClamped(rf * 255F), ToByteClamped(gf * 255F), ToByteClamped(bf * 255F), alpha)
        End Function

        Friend Structure HsvColor
            Public H As Single '0..360
            Public S As Single '0..1
            Public V As Single '0..1
            Public Sub New(ByVal h As Single, ByVal s As Single, ByVal v As Single)
                Me.H = ClampHueDegrees(h)
                Me.S = Clamp01(s)
                Me.V = Clamp01(v)
            End Sub
        End Structure

        ''' <summary>
        ''' No clamping: A and B are signed, and L is kept as computed.
        ''' </summary>
        Friend Structure OklabColor
            Public L As Single
            Public A As Single
            Public B As Single
            Public Sub New(ByVal l As Single, ByVal a As Single, ByVal b As Single)
                Me.L = l
                Me.A = a
                Me.B = b
            End Sub
        End Structure

        ''' <summary>
        ''' The constructor clamps, but the fields are public. Later assignments skip these rules,
        ''' so the methods below reapply the clamps themselves.
        ''' </summary>
        Friend Structure OklchColor
            Public L As Single
            Public C As Single
            Public H As Single
            Public Sub New(ByVal l As Single, ByVal c As Single, ByVal h As Single)
                Me.L = Clamp01(l)
                Me.C = Math.Max(0F, c)
                Me.H = ClampHueDegrees(h)
            End Sub
        End Structure

        ''' <summary>
        ''' Converts SKColor (sRGB + alpha) to Oklab while retaining alpha outside this function.
        ''' Approach:
        ''' - Decode sRGB channels into linear light.
        ''' - Multiply by Oklab-suggested LMS matrix.
        ''' - Apply cube root.
        ''' - Multiply by Oklab transform matrix.
        ''' This provides more perceptually even transitions than linear sRGB mixing.
        ''' </summary>
        Public Shared Function ToOklab(ByVal c As SKColor) As OklabColor
            Dim r As Double = SrgbToLinear(ToUnit(c.Red))
            Dim g As Double = SrgbToLinear(ToUnit(c.Green))
            Dim b As Double = SrgbToLinear(ToUnit(c.Blue))

            ' These matrices must stay the exact inverses of those in FromOklab. If either set is
            ' changed alone, ToOklab followed by FromOklab no longer returns the input color.
            Dim l As Double = 0.4122214708R * r + 0.5363325363R * g + 0.0514459929R * b
            Dim m As Double = 0.2119034982R * r + 0.6806995451R * g + 0.1073969566R * b
            Dim s As Double = 0.0883024619R * r + 0.2817188376R * g + 0.6299787005R * b

            Dim l_ As Double = SafeCubeRoot(l)
            Dim m_ As Double = SafeCubeRoot(m)
            Dim s_ As Double = SafeCubeRoot(s)

            Dim okL As Double = 0.2104542553R * l_ + 0.793617785R * m_ - 0.0040720468R * s_
            Dim okA As Double = 1.9779984951R * l_ - 2.428592205R * m_ + 0.4505937099R * s_
            Dim okB As Double = 0.0259040371R * l_ + 0.7827717662R * m_ - 0.808675766R * s_

            Return New OklabColor(CSng(okL), CSng(okA), CSng(okB))
        End Function

        ''' <summary>
        ''' Converts Oklab color back to SKColor with explicit alpha.
        ''' This inverse transform is used for perceptual interpolation.
        ''' </summary>
        Public Shared Function FromOklab(ByVal lab As OklabColor, Optional ByVal alpha As Byte = 255) As SKColor
            Dim l_ As Double = lab.L + 0.3963377774R * lab.A + 0.2158037573R * lab.B
            Dim m_ As Double = lab.L - 0.1055613458R * lab.A - 0.0638541728R * lab.B
            Dim s_ As Double = lab.L - 0.0894841775R * lab.A - 1.291485548R * lab.B

            ' Cubing directly is fine for negative values, so the inverse needs no sign handling.
            Dim l As Double = l_ * l_ * l_
            Dim m As Double = m_ * m_ * m_
            Dim s As Double = s_ * s_ * s_

            Dim rL As Double = +4.0767416621R * l - 3.3077115913R * m + 0.2309699292R * s
            Dim gL As Double = -1.2684380046R * l + 2.6097574011R * m - 0.3413193965R * s
            Dim bL As Double = -0.0041960863R * l - 0.7034186147R * m + 1.707614701R * s

            ' Out-of-gamut results, such as a chroma too high for the hue, are clipped per channel
            ' here. A color always comes back, but clipping can shift its hue.
            Dim r As Single = LinearToSrgb(CSng(Math.Max(0R, Math.Min(1R, rL))))
            Dim g As Single = LinearToSrgb(CSng(Math.Max(0R, Math.Min(1R, gL))))
            Dim b As Single = LinearToSrgb(CSng(Math.Max(0R, Math.Min(1R, bL))))

            Return New SKColor(ToByteClamped(r * 255F), ToByteClamped(g * 255F), ToByteClamped(b * 255F), alpha)
        End Function

        ''' <summary>
        ''' Converts SKColor to Oklch (polar Oklab).
        ''' </summary>
        Public Shared Function ToOklch(ByVal c As SKColor) As OklchColor
            Dim lab As OklabColor = ToOklab(c)

            Dim chroma As Double = Math.Sqrt(CDbl((lab.A * lab.A) + (lab.B * lab.B)))
            ' Atan2 returns a value in (-pi, pi], so negative angles are moved into [0, 360)
            ' below. For an exact gray, a and b are both zero, and Atan2 gives a hue of 0.
            Dim hueRadians As Double = Math.Atan2(CDbl(lab.B), CDbl(lab.A))
            Dim hueDegrees As Double = hueRadians * (180R / Math.PI)

            If hueDegrees < 0R Then hueDegrees += 360R

            Return New OklchColor(Clamp01(lab.L), CSng(chroma), CSng(hueDegrees))
        End Function

        ''' <summary>
        ''' Converts Oklch back to SKColor.
        ''' </summary>
        Public Shared Function FromOklch(ByVal lch As OklchColor, Optional ByVal alpha As Byte = 255) As SKColor
            Dim hr As Double = CDbl(lch.H) * (Math.PI / 180R)
            ' Polar to rectangular: chroma is the radius and hue is the angle in the a/b plane.
            Dim a As Single = CSng(CDbl(lch.C) * Math.Cos(hr))
            Dim b As Single = CSng(CDbl(lch.C) * Math.Sin(hr))

            Return FromOklab(New OklabColor(lch.L, a, b), alpha)
        End Function

        ''' <summary>
        ''' Linearly interpolates two colors in encoded sRGB byte space.
        ''' Fast and simple; can appear darker over midpoints depending on endpoints.
        ''' </summary>
        Public Shared Function Mix(ByVal a As SKColor, ByVal b As SKColor, ByVal t As Single) As SKColor
            ' Channels are blended without premultiplying by alpha. Mixing red with transparent
            ' black (0, 0, 0, 0) at 0.5 gives about (128, 0, 0, 128), and the transparent endpoint
            ' still darkens the RGB.
            t = Clamp01(t)

            ' Byte channels widen to Single, so Lerp works on the 0..255 scale directly.
            Dim red As Byte = ToByteClamped(Lerp(a.Red, b.Red, t))
            Dim green As Byte = ToByteClamped(Lerp(a.Green, b.Green, t))
            Dim blue As Byte = ToByteClamped(Lerp(a.Blue, b.Blue, t))
            Dim alpha As Byte = ToByteClamped(Lerp(a.Alpha, b.Alpha, t))

            Return New SKColor(red, green, blue, alpha)
        End Function

        ''' <summary>
        ''' Linearly interpolates in linear-light RGB (physically sensible light blending),
        ''' then converts back to encoded sRGB.
        ''' Alpha is linearly interpolated.
        ''' </summary>
        Public Shared Function MixLinear(ByVal a As SKColor, ByVal b As SKColor, ByVal t As Single) As SKColor
            t = Clamp01(t)

            Dim ar As Single = SrgbToLinear(ToUnit(a.Red))
            Dim ag As Single = SrgbToLinear(ToUnit(a.Green))
            Dim ab As Single = SrgbToLinear(ToUnit(a.Blue))

            Dim br As Single = SrgbToLinear(ToUnit(b.Red))
            Dim bg As Single = SrgbToLinear(ToUnit(b.Green))
            Dim bb As Single = SrgbToLinear(ToUnit(b.Blue))

            Dim rf As Single = LinearToSrgb(Lerp(ar, br, t))
            Dim gf As Single = LinearToSrgb(Lerp(ag, bg, t))
            Dim bf As Single = LinearToSrgb(Lerp(ab, bb, t))
            ' Alpha stays on its 0..255 scale and is not linearized, so it is not multiplied by
            ' 255 below.
            Dim af As Single = Lerp(a.Alpha, b.Alpha, t)

            Return New SKColor(ToByteClamped(rf * 255F), ToByteClamped(gf * 255F), ToByteClamped(bf * 255F), ToByteClamped(af))
        End Function

        ''' <summary>
        ''' Perceptual interpolation in Oklab space.
        ''' This generally yields visually smoother transitions, particularly for hue and lightness shifts.
        ''' Alpha is linearly interpolated.
        ''' </summary>
        Public Shared Function MixPerceptual(ByVal a As SKColor, ByVal b As SKColor, ByVal t As Single) As SKColor
            t = Clamp01(t)

            Dim la As OklabColor = ToOklab(a)
            Dim lb As OklabColor = ToOklab(b)

            Dim ll As Single = Lerp(la.L, lb.L, t)
            Dim aa As Single = Lerp(la.A, lb.A, t)
            Dim ba As Single = Lerp(la.B, lb.B, t)

            Dim alpha As Byte = ToByteClamped(Lerp(a.Alpha, b.Alpha, t))
            Return FromOklab(New OklabColor(ll, aa, ba), alpha)
        End Function

        ''' <summary>
        ''' Perceptual interpolation in Oklch space, using shortest-arc hue interpolation.
        ''' This is excellent for palette generation (ramps, hover/press variants, dynamic tinting).
        ''' Alpha is linearly interpolated.
        ''' </summary>
        Public Shared Function MixPerceptualLch(ByVal a As SKColor, ByVal b As SKColor, ByVal t As Single) As SKColor
            t = Clamp01(t)

            Dim la As OklchColor = ToOklch(a)
            Dim lb As OklchColor = ToOklch(b)

            ' Shortest-arc hue. With la.H = 350 and lb.H = 10, dh = -340 becomes +20, so the
            ' midpoint lands at 0 rather than 180.
            Dim dh As Single = lb.H - la.H
            If dh > 180F Then dh -= 360F
            If dh < -180F Then dh += 360F

            Dim l As Single = Lerp(la.L, lb.L, t)
            ' Chroma is interpolated on its own. A gray endpoint has chroma near zero, so its hue
            ' matters less and less as the mix approaches it.
            Dim c As Single = Lerp(la.C, lb.C, t)
            Dim h As Single = ClampHueDegrees(la.H + (dh * t))

            Dim alpha As Byte = ToByteClamped(Lerp(a.Alpha, b.Alpha, t))
            Return FromOklch(New OklchColor(l, c, h), alpha)
        End Function

        ''' <summary>
        ''' Readability alias for two-color interpolation (same as Mix).
        ''' </summary>
        Public Shared Function Colors(ByVal a As SKColor, ByVal b As SKColor, ByVal t As Single) As SKColor
            Return Mix(a, b, t)
        End Function

        ''' <summary>
        ''' Tints a color toward white by the given amount [0..1].
        ''' Works great for hover / selected / elevated states.
        ''' </summary>
        Public Shared Function Tint(ByVal c As SKColor, ByVal amount As Single) As SKColor
            Return Mix(c, SKColors.White, amount)
        End Function

        ''' <summary>
        ''' Linear-light tint toward white by amount [0..1].
        ''' Good when you want physically smoother brightening.
        ''' </summary>
        Public Shared Function TintLinear(ByVal c As SKColor, ByVal amount As Single) As SKColor
            Return MixLinear(c, SKColors.White, amount)
        End Function

        ''' <summary>
        ''' Shades a color toward black by the given amount [0..1].
        ''' Useful for pressed / focused / disabled states.
        ''' </summary>
        Public Shared Function Shade(ByVal c As SKColor, ByVal amount As Single) As SKColor
            Return Mix(c, SKColors.Black, amount)
        End Function

        ''' <summary>
        ''' Linear-light shade toward black by amount [0..1].
        ''' </summary>
        Public Shared Function ShadeLinear(ByVal c As SKColor, ByVal amount As Single) As SKColor
            Return MixLinear(c, SKColors.Black, amount)
        End Function

        ''' <summary>
        ''' Returns a color with a specified explicit alpha [0..255].
        ''' </summary>
        Public Shared Function WithAlpha(ByVal c As SKColor, ByVal alpha As Byte) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, alpha)
        End Function

        ''' <summary>
        ''' Returns a color with alpha set from normalized [0..1].
        ''' </summary>
        Public Shared Function WithAlpha(ByVal c As SKColor, ByVal alpha01 As Single) As SKColor
            alpha01 = Clamp01(alpha01)
            Return New SKColor(c.Red, c.Green, c.Blue, ToByteClamped(alpha01 * 255F))
        End Function

        ''' <summary>
        ''' Scales alpha by factor [0..1] (e.g., disabled opacity).
        ''' </summary>
        Public Shared Function ScaleAlpha(ByVal c As SKColor, ByVal factor As Single) As SKColor
            factor = Clamp01(factor)
            ' An alpha of 200 with factor 0.5 gives 100.
            Return New SKColor(c.Red, c.Green, c.Blue, ToByteClamped(CSng(c.Alpha) * factor))
        End Function

        ''' <summary>
        ''' Adds delta to alpha and clamps to [0..255].
        ''' </summary>
        Public Shared Function AddAlpha(ByVal c As SKColor, ByVal delta As Integer) As SKColor
            ' Byte plus Integer is computed as Integer, so out-of-range sums are clamped instead
            ' of wrapping. For example, 250 + 10 gives 255, and 5 - 20 gives 0.
            Dim a As Integer = c.Alpha + delta
            Return New SKColor(c.Red, c.Green, c.Blue, ClampByte(a))
        End Function

        ''' <summary>
        ''' Multiplies RGB channels by factor (>= 0), preserving alpha.
        ''' Useful for simple brightness adjustments.
        ''' </summary>
        Public Shared Function ScaleRgb(ByVal c As SKColor, ByVal factor As Single) As SKColor
            ' Unlike Clamp01, a NaN or infinite factor leaves the color unchanged, because it is
            ' treated as 1 rather than 0.
            If Single.IsNaN(factor) OrElse Single.IsInfinity(factor) Then factor = 1F
            If factor < 0F Then factor = 0F

            ' The factor has no upper bound. Channels saturate at 255 in ToByteClamped, so 200 *
            ' 1.5 gives 255.
            Dim rf As Single = c.Red * factor
            Dim gf As Single = c.Green * factor
            Dim bf As Single = c.Blue * factor

            Return New SKColor(ToByteClamped(rf), ToByteClamped(gf), ToByteClamped(bf), c.Alpha)
        End Function

        ''' <summary>
        ''' Readability alias for Mix. Reads like "toward target by amount".
        ''' </summary>
        Public Shared Function Toward(ByVal c As SKColor, ByVal target As SKColor, ByVal amount As Single) As SKColor
            Return Mix(c, target, amount)
        End Function

        ''' <summary>
        ''' Readability alias for MixLinear.
        ''' </summary>
        Public Shared Function TowardLinear(ByVal c As SKColor, ByVal target As SKColor, ByVal amount As Single) As SKColor
            Return MixLinear(c, target, amount)
        End Function

        ''' <summary>
        ''' Readability alias for Tint.
        ''' </summary>
        Public Shared Function TowardWhite(ByVal c As SKColor, ByVal amount As Single) As SKColor
            Return Tint(c, amount)
        End Function

        ''' <summary>
        ''' Readability alias for TintLinear.
        ''' </summary>
        Public Shared Function TowardWhiteLinear(ByVal c As SKColor, ByVal amount As Single) As SKColor
            Return TintLinear(c, amount)
        End Function

        ''' <summary>
        ''' Readability alias for Shade.
        ''' </summary>
        Public Shared Function TowardBlack(ByVal c As SKColor, ByVal amount As Single) As SKColor
            Return Shade(c, amount)
        End Function

        ''' <summary>
        ''' Readability alias for ShadeLinear.
        ''' </summary>
        Public Shared Function TowardBlackLinear(ByVal c As SKColor, ByVal amount As Single) As SKColor
            Return ShadeLinear(c, amount)
        End Function

        ''' <summary>
        ''' Readability alias for MixPerceptual.
        ''' </summary>
        Public Shared Function TowardPerceptual(ByVal c As SKColor, ByVal target As SKColor, ByVal amount As Single) As SKColor
            Return MixPerceptual(c, target, amount)
        End Function

        ''' <summary>
        ''' Readability alias for MixPerceptualLch.
        ''' </summary>
        Public Shared Function TowardPerceptualLch(ByVal c As SKColor, ByVal target As SKColor, ByVal amount As Single) As SKColor
            Return MixPerceptualLch(c, target, amount)
        End Function

        ''' <summary>
        ''' Increases saturation by moving saturation up toward 1 in HSL space.
        ''' Amount in [0..1]; typical state usage: selected, hover emphasis.
        ''' </summary>
        Public Shared Function Saturate(ByVal c As SKColor, ByVal amount As Single) As SKColor
            amount = Clamp01(amount)
            Dim hsl As HslColor = RgbToHsl(c)
            ' Moves saturation toward 1 by the given fraction of the remaining gap. A saturation
            ' of 0.4 with amount 0.5 becomes 0.7. A gray input has hue 0, so saturating it
            ' produces a red tint.
            hsl.S = Clamp01(hsl.S + ((1F - hsl.S) * amount))
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' Decreases saturation by scaling toward grayscale in HSL space.
        ''' Amount in [0..1]; typical state usage: disabled or de-emphasis.
        ''' </summary>
        Public Shared Function Desaturate(ByVal c As SKColor, ByVal amount As Single) As SKColor
            amount = Clamp01(amount)
            Dim hsl As HslColor = RgbToHsl(c)
            ' An amount of 1 gives the gray with the same HSL lightness.
            hsl.S = Clamp01(hsl.S * (1F - amount))
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' Sets saturation directly in HSL space [0..1].
        ''' </summary>
        Public Shared Function WithSaturation(ByVal c As SKColor, ByVal saturation As Single) As SKColor
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.S = Clamp01(saturation)
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' Shifts lightness by additive delta in HSL (clamped), preserving hue/saturation.
        ''' This is convenient for simple lighten/darken flows.
        ''' </summary>
        Public Shared Function ShiftLightness(ByVal c As SKColor, ByVal delta As Single) As SKColor
            ' Any delta beyond plus or minus 1 would already push the lightness to 0 or 1.
            delta = ClampSigned1(delta)
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.L = Clamp01(hsl.L + delta)
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' Sets lightness directly in HSL [0..1].
        ''' </summary>
        Public Shared Function WithLightness(ByVal c As SKColor, ByVal lightness As Single) As SKColor
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.L = Clamp01(lightness)
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' Shifts hue in HSL by delta, expressed as a fraction of a full turn (wrapped into [0, 1)).
        ''' </summary>
        Public Shared Function ShiftHue(ByVal c As SKColor, ByVal delta As Single) As SKColor
            Dim hsl As HslColor = RgbToHsl(c)
            ' Delta is a fraction of a turn, so 0.5 shifts by 180 degrees and -0.25 by -90
            ' degrees.
            hsl.H = Repeat01(hsl.H + delta)
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' Builds an SKColor from HSV (hue in degrees, saturation and value in [0..1]).
        ''' </summary>
        Public Shared Function FromHsv(ByVal h As Single, ByVal s As Single, ByVal v As Single, Optional ByVal alpha As Byte = 255) As SKColor
            h = ClampHueDegrees(h)
            s = Clamp01(s)
            v = Clamp01(v)

            Dim chroma As Single = v * s
            ' This is the secondary component within each 60-degree sector. At h = 90, (1.5 Mod 2)
            ' - 1 = 0.5, so x = chroma * 0.5.
            Dim x As Single = chroma * (1F - Math.Abs(((h / 60F) Mod 2F) - 1F))
            Dim m As Single = v - chroma

            Dim rf As Single = 0F
            Dim gf As Single = 0F
            Dim bf As Single = 0F

            ' Normalization keeps h below 360, so the last branch covers [300, 360).
            If h < 60F Then
                rf = chroma
                gf = x
            ElseIf h < 120F Then
                rf = x
                gf = chroma
            ElseIf h < 180F Then
                gf = chroma
                bf = x
            ElseIf h < 240F Then
                gf = x
                bf = chroma
            ElseIf h < 300F Then
                rf = x
                bf = chroma
            Else
                rf = chroma
                bf = x
            End If

            ' Adding m lifts all channels so that the maximum equals v.
            Return New SKColor(ToByteClamped((rf + m) * 255F), ToByteClamped((gf + m) * 255F), ToByteClamped((bf + m) * 255F), alpha)
        End Function

        ''' <summary>
        ''' Converts an SKColor into HSV (hue in degrees).
        ''' </summary>
        Public Shared Function ToHsv(ByVal c As SKColor) As HsvColor
            Dim r As Single = ToUnit(c.Red)
            Dim g As Single = ToUnit(c.Green)
            Dim b As Single = ToUnit(c.Blue)

            Dim max As Single = Math.Max(r, Math.Max(g, b))
            Dim min As Single = Math.Min(r, Math.Min(g, b))
            Dim d As Single = max - min

            Dim h As Single = 0F
            ' Black has max = 0. It reports saturation 0 instead of dividing by zero.
            Dim s As Single = If(max <= 0F, 0F, d / max)
            Dim v As Single = max

            If d > 0.00001F Then
                If max = r Then
                    ' Mod keeps the sign here too, so magenta gives (0 - 1) / 1 = -1, then -60
                    ' degrees. The HsvColor constructor wraps that to 300.
                    h = 60F * (((g - b) / d) Mod 6F)
                ElseIf max = g Then
                    h = 60F * (((b - r) / d) + 2F)
                Else
                    h = 60F * (((r - g) / d) + 4F)
                End If
            End If

            Return New HsvColor(h, s, v)
        End Function

        ''' <summary>
        ''' Formats the RGB channels as a "#RRGGBB" hex string.
        ''' </summary>
        Public Shared Function ToHexRgb(ByVal c As SKColor) As String
            ' Alpha is not included in the string.
            Return String.Format("#{0:X2}{1:X2}{2:X2}", c.Red, c.Green, c.Blue)
        End Function

        ''' <summary>
        ''' Public access to [0, 1] clamping.
        ''' </summary>
        Public Shared Function ClampUnit(ByVal v As Single) As Single
            Return Clamp01(v)
        End Function

        ''' <summary>
        ''' Public access to hue normalization into [0, 360).
        ''' </summary>
        Public Shared Function NormalizeHueDegrees(ByVal h As Single) As Single
            Return ClampHueDegrees(h)
        End Function

        ''' <summary>
        ''' Shifts Oklch lightness by additive delta (clamped).
        ''' </summary>
        Public Shared Function ShiftLightnessPerceptual(ByVal c As SKColor, ByVal delta As Single) As SKColor
            delta = ClampSigned1(delta)
            Dim lch As OklchColor = ToOklch(c)
            lch.L = Clamp01(lch.L + delta)
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Sets Oklch lightness directly [0..1].
        ''' </summary>
        Public Shared Function WithLightnessPerceptual(ByVal c As SKColor, ByVal lightness As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.L = Clamp01(lightness)
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Multiplies Oklch chroma by factor (>= 0).
        ''' </summary>
        Public Shared Function ScaleChromaPerceptual(ByVal c As SKColor, ByVal factor As Single) As SKColor
            ' As in ScaleRgb, a non-finite factor leaves the chroma unchanged.
            If Single.IsNaN(factor) OrElse Single.IsInfinity(factor) Then factor = 1F
            If factor < 0F Then factor = 0F

            Dim lch As OklchColor = ToOklch(c)
            lch.C *= factor
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Adds delta to Oklch chroma, never going below zero.
        ''' </summary>
        Public Shared Function ShiftChromaPerceptual(ByVal c As SKColor, ByVal delta As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.C = Math.Max(0F, lch.C + delta)
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Sets Oklch chroma directly (>= 0).
        ''' </summary>
        Public Shared Function WithChromaPerceptual(ByVal c As SKColor, ByVal chroma As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.C = Math.Max(0F, chroma)
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Shifts Oklch hue by delta degrees.
        ''' </summary>
        Public Shared Function ShiftHuePerceptual(ByVal c As SKColor, ByVal deltaDegrees As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.H = ClampHueDegrees(lch.H + deltaDegrees)
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Sets Oklch hue directly in degrees.
        ''' </summary>
        Public Shared Function WithHuePerceptual(ByVal c As SKColor, ByVal hueDegrees As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.H = ClampHueDegrees(hueDegrees)
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Returns luminance using sRGB primaries in linear-light space.
        ''' Useful for readability and contrast calculations.
        ''' </summary>
        Public Shared Function Luminance(ByVal c As SKColor) As Single
            Dim r As Single = SrgbToLinear(ToUnit(c.Red))
            Dim g As Single = SrgbToLinear(ToUnit(c.Green))
            Dim b As Single = SrgbToLinear(ToUnit(c.Blue))
            ' Rec. 709 weights on linear channels, summing to 1. White gives 1 and black gives 0.
            ' Alpha is ignored, so translucent colors should be composited with Over first.
            Return (0.2126F * r) + (0.7152F * g) + (0.0722F * b)
        End Function

        ''' <summary>
        ''' True when this color is perceived as light.
        ''' </summary>
        Public Shared Function IsLight(ByVal c As SKColor, Optional ByVal threshold As Single = 0.55F) As Boolean
            ' The threshold applies to relative luminance, not HSL lightness. Mid-gray (128) has a
            ' luminance of about 0.216, so it counts as dark.
            Return Luminance(c) >= threshold
        End Function

        ''' <summary>
        ''' True when this color is perceived as dark.
        ''' </summary>
        Public Shared Function IsDark(ByVal c As SKColor, Optional ByVal threshold As Single = 0.55F) As Boolean
            Return Not IsLight(c, threshold)
        End Function

        ''' <summary>
        ''' Computes WCAG contrast ratio between two colors.
        ''' </summary>
        Public Shared Function ContrastRatio(ByVal a As SKColor, ByVal b As SKColor) As Single
            Dim la As Single = Luminance(a)
            Dim lb As Single = Luminance(b)
            Dim max As Single = Math.Max(la, lb)
            Dim min As Single = Math.Min(la, lb)
            ' The 0.05 offset bounds the ratio between 1 and 21. White on black gives 1.05 / 0.05
            ' = 21.
            Return (max + 0.05F) / (min + 0.05F)
        End Function

        ''' <summary>
        ''' Selects the most readable text color for a given background from a dark/light pair.
        ''' </summary>
        Public Shared Function ChooseReadableText(ByVal background As SKColor, ByVal darkText As SKColor, ByVal lightText As SKColor) As SKColor
            Dim c1 As Single = ContrastRatio(background, darkText)
            Dim c2 As Single = ContrastRatio(background, lightText)
            ' Ties go to the light text.
            Return If(c2 >= c1, lightText, darkText)
        End Function

        ''' <summary>
        ''' Alpha compositing (foreground over background) in sRGB-encoded channels.
        ''' Useful for overlays such as scrims, shadows, hover tints.
        ''' </summary>
        Public Shared Function Over(ByVal background As SKColor, ByVal foreground As SKColor) As SKColor
            Dim a1 As Single = ToUnit(background.Alpha)
            Dim a2 As Single = ToUnit(foreground.Alpha)

            ' Straight (non-premultiplied) "over". The result alpha is 0 only when both inputs are
            ' fully transparent.
            Dim outA As Single = a2 + (a1 * (1F - a2))
            If outA <= 0F Then
                Return New SKColor(0, 0, 0, 0)
            End If

            Dim r1 As Single = ToUnit(background.Red)
            Dim g1 As Single = ToUnit(background.Green)
            Dim b1 As Single = ToUnit(background.Blue)

            Dim r2 As Single = ToUnit(foreground.Red)
            Dim g2 As Single = ToUnit(foreground.Green)
            Dim b2 As Single = ToUnit(foreground.Blue)

            ' Dividing by outA converts the premultiplied sum back to straight color. A foreground
            ' with alpha 128 over an opaque background gives outA = 1, with about half of each
            ' color.
            Dim outR As Single = ((r2 * a2) + (r1 * a1 * (1F - a2))) / outA
            Dim outG As Single = ((g2 * a2) + (g1 * a1 * (1F - a2))) / outA
            Dim outB As Single = ((b2 * a2) + (b1 * a1 * (1F - a2))) / outA

            Return New SKColor(ToByteClamped(outR * 255F), ToByteClamped(outG * 255F), ToByteClamped(outB * 255F), ToByteClamped(outA * 255F))
        End Function

        ''' <summary>
        ''' Shorthand for composing an overlay color with explicit alpha over a background.
        ''' </summary>
        Public Shared Function Overlay(ByVal background As SKColor, ByVal overlayRgb As SKColor, ByVal overlayAlpha As Byte) As SKColor
            ' The alpha of overlayRgb is ignored and replaced by overlayAlpha.
            Dim f As New SKColor(overlayRgb.Red, overlayRgb.Green, overlayRgb.Blue, overlayAlpha)
            Return Over(background, f)
        End Function

        ''' <summary>
        ''' Compares RGB values only (ignoring alpha).
        ''' </summary>
        Public Shared Function EqualsRgb(ByVal a As SKColor, ByVal b As SKColor) As Boolean
            Return a.Red = b.Red AndAlso a.Green = b.Green AndAlso a.Blue = b.Blue
        End Function

        ''' <summary>
        ''' Compares RGBA values exactly.
        ''' </summary>
        Public Shared Function EqualsRgba(ByVal a As SKColor, ByVal b As SKColor) As Boolean
            Return a.Red = b.Red AndAlso a.Green = b.Green AndAlso a.Blue = b.Blue AndAlso a.Alpha = b.Alpha
        End Function

    End Class
End Namespace
