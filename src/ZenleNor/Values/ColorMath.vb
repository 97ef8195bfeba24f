' Converts and adjusts SkiaSharp SKColor values across sRGB, linear RGB, HSL, HSV, OKLab and
' OKLCH. Most operations follow one path: turn the 8-bit channels into 0..1 floats, convert into
' the working space, adjust or interpolate there, then convert back and round to bytes through
' ToByteClamped. HSL is private and serves only the saturation, lightness and hue helpers, while
' HSV, OKLab and OKLCH expose Friend structures and conversions. The class holds no state, so
' calls can come in any order. Many Tint, Shade and Toward methods are thin wrappers over the Mix
' family.
Imports SkiaSharp

Namespace ZenleNor.Values

    Friend NotInheritable Class ColorMath
        ''' <summary>
        ''' The private constructor prevents instances, since every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Helpers"
        ''' <summary>
        ''' NaN and infinities map to 0 rather than to the nearest bound, so +Infinity yields 0, not
        ''' 1.
        ''' </summary>
        Private Shared Function Clamp01(t As Single) As Single
            If Single.IsNaN(t) OrElse Single.IsInfinity(t) Then Return 0S
            If t < 0S Then Return 0S
            If t > 1S Then Return 1S
            Return t
        End Function

        ''' <summary>
        ''' Same guard as Clamp01 but for a signed range; the lightness-shift methods use it so a
        ''' delta can move a value across its full range in either direction.
        ''' </summary>
        Private Shared Function ClampSigned1(t As Single) As Single
            If Single.IsNaN(t) OrElse Single.IsInfinity(t) Then Return 0S
            If t < -1S Then Return -1S
            If t > 1S Then Return 1S
            Return t
        End Function

        ''' <summary>
        ''' Saturating integer-to-byte conversion, used by AddAlpha so that sums outside 0..255
        ''' stick at the limits instead of overflowing CByte.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v <= 0 Then Return 0
            If v >= 255 Then Return 255
            Return CByte(v)
        End Function

        ''' <summary>
        ''' Expects a value already scaled to 0..255. Math.Round's default rounds halves to the even
        ''' neighbour, so 127.5 becomes 128 and 126.5 becomes 126.
        ''' </summary>
        Private Shared Function ToByteClamped(v As Single) As Byte
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0
            If v <= 0S Then Return 0
            If v >= 255S Then Return 255
            Return CByte(Math.Round(CDbl(v)))
        End Function

        Private Shared Function ToUnit(v As Byte) As Single
            Return v / 255S
        End Function

        ''' <summary>
        ''' t is not clamped here; each public caller clamps it first, so results never extrapolate
        ''' past the endpoints.
        ''' </summary>
        Private Shared Function Lerp(a As Single, b As Single, t As Single) As Single
            Return a + (b - a) * t
        End Function

        ''' <summary>
        ''' Wraps any finite value into [0,1): -0.25 gives 0.75, 1.25 gives 0.25 and exactly 1 gives
        ''' 0. HSL hue uses this because it is stored in turns.
        ''' </summary>
        Private Shared Function Repeat01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0S
            v -= CSng(Math.Floor(v))
            If v < 0S Then v += 1S
            Return v
        End Function

        ''' <summary>
        ''' Math.Pow returns NaN for a negative base with a fractional exponent, so the sign is
        ''' split off and restored; -8 gives -2.
        ''' </summary>
        Private Shared Function SafeCubeRoot(x As Double) As Double
            If x = 0R Then Return 0R
            If x > 0R Then
                Return Math.Pow(x, 1.0R / 3.0R)
            Else
                Return -Math.Pow(-x, 1.0R / 3.0R)
            End If
        End Function

        ''' <summary>
        ''' This wraps rather than clamps. VB's Mod keeps the dividend's sign, so -30 Mod 360 is
        ''' -30, and adding 360 gives 330; 360 and 720 both become 0.
        ''' </summary>
        Private Shared Function ClampHueDegrees(h As Single) As Single
            If Single.IsNaN(h) OrElse Single.IsInfinity(h) Then Return 0S
            Dim hh As Single = h Mod 360S
            If hh < 0S Then hh += 360S
            Return hh
        End Function
#End Region

#Region "sRGB <-> Lineal"
        ''' <summary>
        ''' sRGB decoding with the input clamped first; the linear segment near black avoids the
        ''' power curve's steep start. Mid value 0.5 decodes to about 0.214.
        ''' </summary>
        Private Shared Function SrgbToLinear(x As Single) As Single
            x = Clamp01(x)
            If x <= 0.04045F Then
                Return x / 12.92F
            Else
                Return CSng(Math.Pow((x + 0.055F) / 1.055F, 2.4F))
            End If
        End Function

        ''' <summary>
        ''' Inverse of SrgbToLinear; linear 0.5 encodes to about 0.735.
        ''' </summary>
        Private Shared Function LinearToSrgb(x As Single) As Single
            x = Clamp01(x)
            If x <= 0.0031308F Then
                Return 12.92F * x
            Else
                Return 1.055F * CSng(Math.Pow(x, 1.0R / 2.4R)) - 0.055F
            End If
        End Function
#End Region

#Region "HSL/HSV"
        ''' <summary>
        ''' Hue here is a fraction of a turn in [0,1), unlike HsvColor, which uses degrees. The
        ''' constructor wraps and clamps, but later field assignments bypass it, so callers clamp
        ''' what they assign.
        ''' </summary>
        Private Structure HslColor
            Friend H As Single
            Friend S As Single
            Friend L As Single

            Friend Sub New(h As Single, s As Single, l As Single)
                Me.H = Repeat01(h)
                Me.S = Clamp01(s)
                Me.L = Clamp01(l)
            End Sub
        End Structure

        ''' <summary>
        ''' Hue in degrees [0,360); S and V in 0..1.
        ''' </summary>
        Friend Structure HsvColor
            Friend H As Single
            Friend S As Single
            Friend V As Single

            Friend Sub New(h As Single, s As Single, v As Single)
                Me.H = ClampHueDegrees(h)
                Me.S = Clamp01(s)
                Me.V = Clamp01(v)
            End Sub
        End Structure

        ''' <summary>
        ''' Pure red (255,0,0) traces as mx 1, mn 0, d 1, l 0.5, s = 1/(2-1) = 1, h = 0.
        ''' </summary>
        Private Shared Function RgbToHsl(c As SKColor) As HslColor
            Dim r As Single = ToUnit(c.Red)
            Dim g As Single = ToUnit(c.Green)
            Dim b As Single = ToUnit(c.Blue)

            Dim mx As Single = Math.Max(r, Math.Max(g, b))
            Dim mn As Single = Math.Min(r, Math.Min(g, b))
            Dim d As Single = mx - mn

            Dim h As Single = 0S
            Dim l As Single = (mx + mn) * 0.5F
            Dim s As Single = 0S

            ' Channels within 0.00001 of each other count as gray: H and S stay 0, so later
            ' saturation increases on a gray start from hue 0 (red).
            If d > 0.00001F Then
                ' The divisor depends on which half of the lightness range the colour sits in,
                ' keeping S within 0..1.
                If l < 0.5F Then s = d / (mx + mn) Else s = d / (2S - mx - mn)

                If mx = r Then
                    h = (g - b) / d
                    ' Keeps the red sector positive: (1,0,0.5) gives -0.5, plus 6 is 5.5, and
                    ' dividing by 6 below gives about 0.917 of a turn (330°).
                    If g < b Then h += 6S
                ElseIf mx = g Then
                    h = (b - r) / d + 2S
                Else
                    h = (r - g) / d + 4S
                End If

                ' Sector values run 0..6, so dividing by 6 converts them to turns.
                h /= 6S
            End If

            Return New HslColor(h, s, l)
        End Function

        ''' <summary>
        ''' Trapezoid profile over one turn: it ramps from p to q across the first sixth, holds q
        ''' until one half, ramps back down until two thirds, then stays at p. The Repeat01 call
        ''' lets callers pass hue offsets outside 0..1.
        ''' </summary>
        Private Shared Function HueToRgb(p As Single, q As Single, t As Single) As Single
            t = Repeat01(t)
            If t < 1S / 6S Then Return p + (q - p) * 6S * t
            If t < 1S / 2S Then Return q
            If t < 2S / 3S Then Return p + (q - p) * (2S / 3S - t) * 6S
            Return p
        End Function

        Private Shared Function HslToRgb(hsl As HslColor, alpha As Byte) As SKColor
            Dim h As Single = Repeat01(hsl.H)
            Dim s As Single = Clamp01(hsl.S)
            Dim l As Single = Clamp01(hsl.L)

            Dim r As Single
            Dim g As Single
            Dim b As Single

            ' Zero saturation skips the hue math and returns a gray at lightness l.
            If s <= 0.00001F Then
                r = l
                g = l
                b = l
            Else
                Dim q As Single
                ' q is the channel maximum for this lightness and saturation; with l 0.5 and s 1
                ' it is 1, and p below becomes 0.
                If l < 0.5F Then
                    q = l * (1S + s)
                Else
                    q = l + s - l * s
                End If

                Dim p As Single = 2S * l - q
                ' The channels sample the profile a third of a turn apart. For hue 0, r samples
                ' 1/3 (plateau, 1), g samples 0 (0) and b samples -1/3, which wraps to 2/3 and
                ' gives p (0): pure red.
                r = HueToRgb(p, q, h + (1S / 3S))
                g = HueToRgb(p, q, h)
                b = HueToRgb(p, q, h - (1S / 3S))
            End If

            Return New SKColor(ToByteClamped(r * 255S), ToByteClamped(g * 255S), ToByteClamped(b * 255S), alpha)
        End Function

        ''' <summary>
        ''' Hue is in degrees and wraps, so 360 behaves like 0. With h 90, s 1 and v 1: c 1, x = 1 -
        ''' |1.5 - 1| = 0.5, m 0, giving (0.5, 1, 0) and bytes (128, 255, 0).
        ''' </summary>
        Friend Shared Function FromHsv(h As Single, s As Single, v As Single, Optional alpha As Byte = 255) As SKColor
            h = ClampHueDegrees(h)
            s = Clamp01(s)
            v = Clamp01(v)

            Dim c As Single = v * s
            ' The division runs before Mod, so this is (h/60) Mod 2, the position within the
            ' current 60° sector pair.
            Dim x As Single = c * (1S - Math.Abs((h / 60S Mod 2S) - 1S))
            Dim m As Single = v - c

            Dim rp As Single = 0S, gp As Single = 0S, bp As Single = 0S

            ' Each 60° sector assigns c and x to a different channel pair; the third channel stays
            ' 0 before m is added.
            If h < 60S Then
                rp = c : gp = x
            ElseIf h < 120S Then
                rp = x : gp = c
            ElseIf h < 180S Then
                gp = c : bp = x
            ElseIf h < 240S Then
                gp = x : bp = c
            ElseIf h < 300S Then
                rp = x : bp = c
            Else
                rp = c : bp = x
            End If

            Return New SKColor(
            ToByteClamped((rp + m) * 255S),
            ToByteClamped((gp + m) * 255S),
            ToByteClamped((bp + m) * 255S),
            alpha)
        End Function

        ''' <summary>
        ''' Black yields S 0 rather than a division by zero.
        ''' </summary>
        Friend Shared Function ToHsv(c As SKColor) As HsvColor
            Dim r As Single = ToUnit(c.Red)
            Dim g As Single = ToUnit(c.Green)
            Dim b As Single = ToUnit(c.Blue)

            Dim mx As Single = Math.Max(r, Math.Max(g, b))
            Dim mn As Single = Math.Min(r, Math.Min(g, b))
            Dim d As Single = mx - mn

            Dim h As Single = 0S
            Dim s As Single = If(mx <= 0S, 0S, d / mx)
            Dim v As Single = mx

            If d > 0.00001F Then
                If mx = r Then
                    ' Mod keeps the sign here, so (1,0,0.5) gives 60 * -0.5 = -30; the HsvColor
                    ' constructor wraps that to 330.
                    h = 60S * ((g - b) / d Mod 6S)
                ElseIf mx = g Then
                    h = 60S * ((b - r) / d + 2S)
                Else
                    h = 60S * ((r - g) / d + 4S)
                End If
            End If

            Return New HsvColor(h, s, v)
        End Function

        ''' <summary>
        ''' Alpha is left out. Each channel becomes two uppercase hex digits: (255,128,0) gives
        ''' "#FF8000".
        ''' </summary>
        Friend Shared Function ToHexRgb(c As SKColor) As String
            Return $"#{c.Red:X2}{c.Green:X2}{c.Blue:X2}"
        End Function

#End Region

#Region "OKLab / OKLCH (perceptual)"
        ''' <summary>
        ''' The constructor does no clamping, so interpolated values pass through as given;
        ''' FromOklab clips whatever falls outside the displayable range.
        ''' </summary>
        Friend Structure OklabColor
            Friend L As Single ' 0..1
            Friend A As Single ' ~ -0.4..0.4
            Friend B As Single ' ~ -0.4..0.4
            Friend Sub New(l As Single, a As Single, b As Single)
                Me.L = l : Me.A = a : Me.B = b
            End Sub
        End Structure

        ''' <summary>
        ''' The constructor clamps L, floors C at 0 and wraps H, but direct field writes skip these
        ''' rules, so callers clamp what they assign.
        ''' </summary>
        Friend Structure OklchColor
            Friend L As Single ' 0..1
            Friend C As Single ' 0..~0.4
            Friend H As Single ' 0..360 degrees
            Friend Sub New(l As Single, c As Single, h As Single)
                Me.L = Clamp01(l)
                Me.C = Math.Max(0S, c)
                Me.H = ClampHueDegrees(h)
            End Sub
        End Structure

        ''' <summary>
        ''' Pipeline: sRGB bytes decoded to linear light, then linear RGB to LMS cone responses, a
        ''' cube root, and a second matrix to Lab. White comes out near L 1 with a and b near 0.
        ''' </summary>
        Friend Shared Function ToOklab(c As SKColor) As OklabColor
            Dim r As Double = SrgbToLinear(ToUnit(c.Red))
            Dim g As Double = SrgbToLinear(ToUnit(c.Green))
            Dim b As Double = SrgbToLinear(ToUnit(c.Blue))

            ' Matriz RGB lineal -> LMS
            Dim l_ As Double = 0.4122214708R * r + 0.5363325363R * g + 0.0514459929R * b
            Dim m_ As Double = 0.2119034982R * r + 0.6806995451R * g + 0.1073969566R * b
            Dim s_ As Double = 0.0883024619R * r + 0.2817188376R * g + 0.6299787005R * b

            ' The cube root is the nonlinearity that makes equal Lab distances roughly equal in
            ' perceived difference.
            Dim l As Double = SafeCubeRoot(l_)
            Dim m As Double = SafeCubeRoot(m_)
            Dim s As Double = SafeCubeRoot(s_)

            Dim okL As Double = 0.2104542553R * l + 0.793617785R * m - 0.0040720468R * s
            Dim okA As Double = 1.9779984951R * l - 2.428592205R * m + 0.4505937099R * s
            Dim okB As Double = 0.0259040371R * l + 0.7827717662R * m - 0.808675766R * s

            Return New OklabColor(CSng(okL), CSng(okA), CSng(okB))
        End Function

        ''' <summary>
        ''' Inverts ToOklab in reverse order: Lab to cube-rooted LMS, cubing, then LMS to linear
        ''' RGB.
        ''' </summary>
        Friend Shared Function FromOklab(lab As OklabColor, Optional alpha As Byte = 255) As SKColor
            Dim labL As Double = lab.L
            Dim labA As Double = lab.A
            Dim labB As Double = lab.B

            Dim l As Double = labL + 0.3963377774R * labA + 0.2158037573R * labB
            Dim m As Double = labL - 0.1055613458R * labA - 0.0638541728R * labB
            Dim s As Double = labL - 0.0894841775R * labA - 1.291485548R * labB

            Dim l3 As Double = l * l * l
            Dim m3 As Double = m * m * m
            Dim s3 As Double = s * s * s

            Dim r As Double = (4.0767416621R * l3) + (-3.3077115913R * m3) + (0.2309699292R * s3)
            Dim g As Double = (-1.2684380046R * l3) + (2.6097574011R * m3) + (-0.3413193965R * s3)
            Dim b As Double = (-0.0041960863R * l3) + (-0.7034186147R * m3) + (1.707614701R * s3)

            ' Each linear channel is clipped to 0..1 on its own before encoding. Colours outside
            ' the sRGB gamut, such as high-chroma results, therefore lose accuracy and can shift
            ' hue.
            Dim rs As Single = LinearToSrgb(CSng(Math.Max(0R, Math.Min(1R, r))))
            Dim gs As Single = LinearToSrgb(CSng(Math.Max(0R, Math.Min(1R, g))))
            Dim bs As Single = LinearToSrgb(CSng(Math.Max(0R, Math.Min(1R, b))))

            Return New SKColor(ToByteClamped(rs * 255S), ToByteClamped(gs * 255S), ToByteClamped(bs * 255S), alpha)
        End Function

        ''' <summary>
        ''' Polar form of OKLab. For grays, a and b are near zero, so the hue is whatever Atan2
        ''' returns for those tiny values; MixPerceptualLch compensates by borrowing the other
        ''' endpoint's hue.
        ''' </summary>
        Friend Shared Function ToOklch(c As SKColor) As OklchColor
            Dim ok As OklabColor = ToOklab(c)
            Dim chroma As Double = Math.Sqrt(ok.A * ok.A + ok.B * ok.B)
            Dim hue As Double = Math.Atan2(ok.B, ok.A) * (180.0R / Math.PI)
            If hue < 0R Then hue += 360R
            Return New OklchColor(Clamp01(ok.L), CSng(chroma), CSng(hue))
        End Function

        ''' <summary>
        ''' Converts the hue back to radians and rebuilds a and b, keeping L unchanged.
        ''' </summary>
        Friend Shared Function FromOklch(lch As OklchColor, Optional alpha As Byte = 255) As SKColor
            Dim hrad As Double = lch.H * (Math.PI / 180.0R)
            Dim a As Single = CSng(lch.C * Math.Cos(hrad))
            Dim b As Single = CSng(lch.C * Math.Sin(hrad))
            Return FromOklab(New OklabColor(lch.L, a, b), alpha)
        End Function
#End Region

#Region "Mezclas (estilo Color.js)"
        ''' <summary>
        ''' Interpolates the raw sRGB bytes, alpha included. Black and white at 0.5 give 127.5 per
        ''' channel, which rounds to 128.
        ''' </summary>
        Friend Shared Function Mix(a As SKColor, b As SKColor, t As Single) As SKColor
            t = Clamp01(t)
            Dim r As Byte = ToByteClamped(Lerp(a.Red, b.Red, t))
            Dim g As Byte = ToByteClamped(Lerp(a.Green, b.Green, t))
            Dim bl As Byte = ToByteClamped(Lerp(a.Blue, b.Blue, t))
            Dim al As Byte = ToByteClamped(Lerp(a.Alpha, b.Alpha, t))
            Return New SKColor(r, g, bl, al)
        End Function

        ''' <summary>
        ''' Interpolates in linear light, so black and white at 0.5 meet at linear 0.5, which
        ''' encodes to about 188 and looks lighter than Mix's 128. Alpha is interpolated directly in
        ''' byte units, without the gamma curve.
        ''' </summary>
        Friend Shared Function MixLinear(a As SKColor, b As SKColor, t As Single) As SKColor
            t = Clamp01(t)
            Dim ra As Single = SrgbToLinear(ToUnit(a.Red))
            Dim ga As Single = SrgbToLinear(ToUnit(a.Green))
            Dim ba As Single = SrgbToLinear(ToUnit(a.Blue))
            Dim rb As Single = SrgbToLinear(ToUnit(b.Red))
            Dim gb As Single = SrgbToLinear(ToUnit(b.Green))
            Dim bb As Single = SrgbToLinear(ToUnit(b.Blue))

            Dim r As Single = LinearToSrgb(Lerp(ra, rb, t))
            Dim g As Single = LinearToSrgb(Lerp(ga, gb, t))
            Dim bl As Single = LinearToSrgb(Lerp(ba, bb, t))

            Dim al As Single = Lerp(a.Alpha, b.Alpha, t)

            Return New SKColor(ToByteClamped(r * 255S), ToByteClamped(g * 255S), ToByteClamped(bl * 255S), ToByteClamped(al))
        End Function

        ''' <summary>
        ''' Interpolates the OKLab components in a straight line; the result may fall outside the
        ''' gamut and is then clipped by FromOklab.
        ''' </summary>
        Friend Shared Function MixPerceptual(a As SKColor, b As SKColor, t As Single) As SKColor
            t = Clamp01(t)
            Dim oa As OklabColor = ToOklab(a)
            Dim ob As OklabColor = ToOklab(b)
            Dim lab As New OklabColor(Lerp(oa.L, ob.L, t), Lerp(oa.A, ob.A, t), Lerp(oa.B, ob.B, t))
            Dim al As Byte = ToByteClamped(Lerp(a.Alpha, b.Alpha, t))
            Return FromOklab(lab, al)
        End Function

        Friend Shared Function MixPerceptualLch(a As SKColor, b As SKColor, t As Single) As SKColor
            t = Clamp01(t)
            Dim la As OklchColor = ToOklch(a)
            Dim lb As OklchColor = ToOklch(b)

            ' An achromatic endpoint has no meaningful hue, so it takes the other endpoint's hue.
            If la.C <= 0.00001F Then la.H = lb.H
            If lb.C <= 0.00001F Then lb.H = la.H

            ' Interpolación de matiz por el camino más corto (circular)
            Dim dh As Single = lb.H - la.H
            ' Shortest-arc example: la.H 350 and lb.H 10 give dh -340, corrected to 20, so t 0.5
            ' reaches 360, which wraps to 0.
            If dh > 180S Then dh -= 360S
            If dh < -180S Then dh += 360S

            ' The wrap keeps results such as 350 + 20 within [0,360) before the OklchColor
            ' constructor sees them.
            Dim h As Single = ClampHueDegrees(la.H + dh * t)
            Dim l As Single = Lerp(la.L, lb.L, t)
            Dim c As Single = Lerp(la.C, lb.C, t)
            Dim al As Byte = ToByteClamped(Lerp(a.Alpha, b.Alpha, t))

            Return FromOklch(New OklchColor(l, c, h), al)
        End Function

        ''' <summary>
        ''' Same result as Mix.
        ''' </summary>
        Friend Shared Function Colors(a As SKColor, b As SKColor, t As Single) As SKColor
            Return Mix(a, b, t)
        End Function

        ''' <summary>
        ''' Because Mix also interpolates alpha and SKColors.White is opaque, tinting a translucent
        ''' colour makes it more opaque; amount 1 yields opaque white.
        ''' </summary>
        Friend Shared Function Tint(c As SKColor, amount As Single) As SKColor
            Return Mix(c, SKColors.White, amount)
        End Function

        ''' <summary>
        ''' Same alpha behaviour as Tint, with the channels blended in linear light.
        ''' </summary>
        Friend Shared Function TintLinear(c As SKColor, amount As Single) As SKColor
            Return MixLinear(c, SKColors.White, amount)
        End Function

        ''' <summary>
        ''' Moves alpha toward 255 as well, because SKColors.Black is opaque.
        ''' </summary>
        Friend Shared Function Shade(c As SKColor, amount As Single) As SKColor
            Return Mix(c, SKColors.Black, amount)
        End Function

        Friend Shared Function ShadeLinear(c As SKColor, amount As Single) As SKColor
            Return MixLinear(c, SKColors.Black, amount)
        End Function
#End Region

#Region "Opacidad"
        Friend Shared Function WithAlpha(c As SKColor, alpha As Byte) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, alpha)
        End Function

        ''' <summary>
        ''' alpha01 0.5 scales to 127.5 and rounds to 128.
        ''' </summary>
        Friend Shared Function WithAlpha(c As SKColor, alpha01 As Single) As SKColor
            alpha01 = Clamp01(alpha01)
            Return New SKColor(c.Red, c.Green, c.Blue, ToByteClamped(alpha01 * 255S))
        End Function

        ''' <summary>
        ''' factor is clamped to 0..1, so this can only lower alpha: 200 at 0.5 becomes 100.
        ''' </summary>
        Friend Shared Function ScaleAlpha(c As SKColor, factor As Single) As SKColor
            factor = Clamp01(factor)
            Return New SKColor(c.Red, c.Green, c.Blue, ToByteClamped(CSng(c.Alpha) * factor))
        End Function

        ''' <summary>
        ''' Saturates at the limits: 200 + 100 gives 255 and 50 - 80 gives 0.
        ''' </summary>
        Friend Shared Function AddAlpha(c As SKColor, delta As Integer) As SKColor
            Dim a As Integer = CInt(c.Alpha) + delta
            Return New SKColor(c.Red, c.Green, c.Blue, ClampByte(a))
        End Function
#End Region

#Region "Escalado (returns/yields)"
        ''' <summary>
        ''' NaN or infinite factors leave the colour unchanged, and negative ones give black.
        ''' Factors above 1 brighten until a channel hits 255: 200 * 1.5 = 300 becomes 255. Alpha is
        ''' kept.
        ''' </summary>
        Friend Shared Function ScaleRgb(c As SKColor, factor As Single) As SKColor
            If Single.IsNaN(factor) OrElse Single.IsInfinity(factor) Then factor = 1S
            If factor < 0S Then factor = 0S
            Return New SKColor(
            ToByteClamped(CSng(c.Red) * factor),
            ToByteClamped(CSng(c.Green) * factor),
            ToByteClamped(CSng(c.Blue) * factor),
            c.Alpha)
        End Function

        ''' <summary>
        ''' This and the Toward methods below forward unchanged to the matching Mix, MixLinear,
        ''' Tint, Shade or perceptual mix, with the same clamping and alpha interpolation.
        ''' </summary>
        Friend Shared Function Toward(c As SKColor, target As SKColor, amount As Single) As SKColor
            Return Mix(c, target, amount)
        End Function

        Friend Shared Function TowardLinear(c As SKColor, target As SKColor, amount As Single) As SKColor
            Return MixLinear(c, target, amount)
        End Function

        Friend Shared Function TowardWhite(c As SKColor, amount As Single) As SKColor
            Return Tint(c, amount)
        End Function

        Friend Shared Function TowardWhiteLinear(c As SKColor, amount As Single) As SKColor
            Return TintLinear(c, amount)
        End Function

        Friend Shared Function TowardBlack(c As SKColor, amount As Single) As SKColor
            Return Shade(c, amount)
        End Function

        Friend Shared Function TowardBlackLinear(c As SKColor, amount As Single) As SKColor
            Return ShadeLinear(c, amount)
        End Function

        Friend Shared Function TowardPerceptual(c As SKColor, target As SKColor, amount As Single) As SKColor
            Return MixPerceptual(c, target, amount)
        End Function

        Friend Shared Function TowardPerceptualLch(c As SKColor, target As SKColor, amount As Single) As SKColor
            Return MixPerceptualLch(c, target, amount)
        End Function
#End Region

#Region "Saturación/Luminosidad/Tono"
        ''' <summary>
        ''' Moves S the given fraction of the way toward 1: S 0.4 with amount 0.5 gives 0.4 + 0.6 *
        ''' 0.5 = 0.7. A gray has hue 0, so it gains a red cast.
        ''' </summary>
        Friend Shared Function Saturate(c As SKColor, amount As Single) As SKColor
            amount = Clamp01(amount)
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.S = Clamp01(hsl.S + (1S - hsl.S) * amount)
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' amount 1 gives a gray at the same HSL lightness; the input alpha is kept.
        ''' </summary>
        Friend Shared Function Desaturate(c As SKColor, amount As Single) As SKColor
            amount = Clamp01(amount)
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.S = Clamp01(hsl.S * (1S - amount))
            Return HslToRgb(hsl, c.Alpha)
        End Function

        Friend Shared Function WithSaturation(c As SKColor, saturation As Single) As SKColor
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.S = Clamp01(saturation)
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' Delta and result are both clamped, so a delta of +1 always yields white and -1 always
        ''' yields black.
        ''' </summary>
        Friend Shared Function ShiftLightness(c As SKColor, delta As Single) As SKColor
            delta = ClampSigned1(delta)
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.L = Clamp01(hsl.L + delta)
            Return HslToRgb(hsl, c.Alpha)
        End Function

        Friend Shared Function WithLightness(c As SKColor, lightness As Single) As SKColor
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.L = Clamp01(lightness)
            Return HslToRgb(hsl, c.Alpha)
        End Function

        ''' <summary>
        ''' delta is measured in turns, not degrees: 0.5 rotates 180° and 0.25 rotates 90°.
        ''' ShiftHuePerceptual takes degrees instead.
        ''' </summary>
        Friend Shared Function ShiftHue(c As SKColor, delta As Single) As SKColor
            Dim hsl As HslColor = RgbToHsl(c)
            hsl.H = Repeat01(hsl.H + delta)
            Return HslToRgb(hsl, c.Alpha)
        End Function
#End Region

#Region "Acciones perceptuales directas (basadas en OKLCH)"
        ''' <summary>
        ''' Exposes the private Clamp01 and, below, ClampHueDegrees, with the same NaN and wrap
        ''' rules.
        ''' </summary>
        Friend Shared Function ClampUnit(v As Single) As Single
            Return Clamp01(v)
        End Function

        Friend Shared Function NormalizeHueDegrees(h As Single) As Single
            Return ClampHueDegrees(h)
        End Function

        ''' <summary>
        ''' Changes only OKLCH lightness and keeps chroma and hue; the result can clip in FromOklch
        ''' when the new lightness cannot hold the chroma.
        ''' </summary>
        Friend Shared Function ShiftLightnessPerceptual(c As SKColor, delta As Single) As SKColor
            delta = ClampSigned1(delta)
            Dim lch As OklchColor = ToOklch(c)
            lch.L = Clamp01(lch.L + delta)
            Return FromOklch(lch, c.Alpha)
        End Function

        Friend Shared Function WithLightnessPerceptual(c As SKColor, lightness As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.L = Clamp01(lightness)
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Factor 0 removes chroma and leaves a gray at the same OKLab lightness; NaN or infinity
        ''' leaves the colour unchanged.
        ''' </summary>
        Friend Shared Function ScaleChromaPerceptual(c As SKColor, factor As Single) As SKColor
            If Single.IsNaN(factor) OrElse Single.IsInfinity(factor) Then factor = 1S
            If factor < 0S Then factor = 0S
            Dim lch As OklchColor = ToOklch(c)
            lch.C *= factor
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Chroma is floored at 0, so a large negative delta gives a gray.
        ''' </summary>
        Friend Shared Function ShiftChromaPerceptual(c As SKColor, delta As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.C = Math.Max(0S, lch.C + delta)
            Return FromOklch(lch, c.Alpha)
        End Function

        Friend Shared Function WithChromaPerceptual(c As SKColor, chroma As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.C = Math.Max(0S, chroma)
            Return FromOklch(lch, c.Alpha)
        End Function

        ''' <summary>
        ''' Degrees wrap: hue 350 plus 20 gives 10.
        ''' </summary>
        Friend Shared Function ShiftHuePerceptual(c As SKColor, deltaDegrees As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.H = ClampHueDegrees(lch.H + deltaDegrees)
            Return FromOklch(lch, c.Alpha)
        End Function

        Friend Shared Function WithHuePerceptual(c As SKColor, hueDegrees As Single) As SKColor
            Dim lch As OklchColor = ToOklch(c)
            lch.H = ClampHueDegrees(hueDegrees)
            Return FromOklch(lch, c.Alpha)
        End Function
#End Region

#Region "Contraste/Legibilidad"
        ''' <summary>
        ''' The weights sum to 1, so white gives 1 and black gives 0; mid gray (128) gives about
        ''' 0.216 because of the sRGB decoding.
        ''' </summary>
        Friend Shared Function Luminance(c As SKColor) As Single
            ' Luminancia perceptual relativa (sRGB -> lineal)
            Dim r As Single = SrgbToLinear(ToUnit(c.Red))
            Dim g As Single = SrgbToLinear(ToUnit(c.Green))
            Dim b As Single = SrgbToLinear(ToUnit(c.Blue))
            Return 0.2126F * r + 0.7152F * g + 0.0722F * b
        End Function

        ''' <summary>
        ''' With the default 0.55, mid gray at about 0.216 counts as dark. IsDark negates this, so
        ''' exactly one of the two holds for any colour.
        ''' </summary>
        Friend Shared Function IsLight(c As SKColor, Optional threshold As Single = 0.55F) As Boolean
            Return Luminance(c) >= threshold
        End Function

        Friend Shared Function IsDark(c As SKColor, Optional threshold As Single = 0.55F) As Boolean
            Return Not IsLight(c, threshold)
        End Function

        ''' <summary>
        ''' Symmetric in a and b, ranging from 1 to 21: white against black gives 1.05 / 0.05 = 21.
        ''' </summary>
        Friend Shared Function ContrastRatio(a As SKColor, b As SKColor) As Single
            Dim La As Single = Luminance(a)
            Dim Lb As Single = Luminance(b)
            Dim l1 As Single = Math.Max(La, Lb)
            Dim l2 As Single = Math.Min(La, Lb)
            Return (l1 + 0.05F) / (l2 + 0.05F)
        End Function

        Friend Shared Function ChooseReadableText(background As SKColor, darkText As SKColor, lightText As SKColor) As SKColor
            ' Devuelve el color con mayor contraste frente al fondo
            Dim cRatio As Single = ContrastRatio(background, darkText)
            ' On a tie, the light text wins.
            Return If(ContrastRatio(background, lightText) >= cRatio, lightText, darkText)
        End Function
#End Region

#Region "Composición / Overlay"
        ''' <summary>
        ''' Inputs are straight (non-premultiplied) alpha. Each channel is weighted by its coverage
        ''' and then divided by outA to leave straight alpha again. Half-transparent red (alpha 128)
        ''' over opaque white gives outA 1, red 1 and green and blue about 0.498, that is
        ''' (255,127,127).
        ''' </summary>
        Friend Shared Function Over(background As SKColor, foreground As SKColor) As SKColor
            ' Porter-Duff "over" (premultiplicado lógico)
            Dim ab As Single = ToUnit(background.Alpha)
            Dim af As Single = ToUnit(foreground.Alpha)
            Dim outA As Single = af + ab * (1S - af)

            ' outA is 0 only when both inputs are fully transparent; returning early avoids
            ' dividing by zero.
            If outA <= 0S Then Return New SKColor(0, 0, 0, 0)

            Dim rb As Single = ToUnit(background.Red)
            Dim gb As Single = ToUnit(background.Green)
            Dim bb As Single = ToUnit(background.Blue)
            Dim rf As Single = ToUnit(foreground.Red)
            Dim gf As Single = ToUnit(foreground.Green)
            Dim bf As Single = ToUnit(foreground.Blue)

            Dim rOut As Single = (rf * af + rb * ab * (1S - af)) / outA
            Dim gOut As Single = (gf * af + gb * ab * (1S - af)) / outA
            Dim bOut As Single = (bf * af + bb * ab * (1S - af)) / outA

            Return New SKColor(ToByteClamped(rOut * 255S), ToByteClamped(gOut * 255S), ToByteClamped(bOut * 255S), ToByteClamped(outA * 255S))
        End Function

        Friend Shared Function Overlay(background As SKColor, overlayRgb As SKColor, overlayAlpha As Byte) As SKColor
            ' The overlay colour's own alpha is replaced by overlayAlpha before compositing.
            Dim fg = New SKColor(overlayRgb.Red, overlayRgb.Green, overlayRgb.Blue, overlayAlpha)
            Return Over(background, fg)
        End Function
#End Region

#Region "Igualdad práctica (ignorando alfa si se solicita)"
        ''' <summary>
        ''' Alpha is ignored; EqualsRgba adds it as a fourth test.
        ''' </summary>
        Friend Shared Function EqualsRgb(a As SKColor, b As SKColor) As Boolean
            Return a.Red = b.Red AndAlso a.Green = b.Green AndAlso a.Blue = b.Blue
        End Function

        Friend Shared Function EqualsRgba(a As SKColor, b As SKColor) As Boolean
            Return EqualsRgb(a, b) AndAlso a.Alpha = b.Alpha
        End Function
#End Region

    End Class

End Namespace
