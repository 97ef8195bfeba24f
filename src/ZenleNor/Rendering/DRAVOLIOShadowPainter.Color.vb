' Converts colors between RGB and HSL and reduces theme colors to a dark, faintly tinted, opaque
' shadow base. ResolveShadowBase takes the theme's shadow color, or the library default. It then
' either cleans that color or nudges its hue toward the background's cold tint.
' ShadowBase_FromSurface instead derives a base from the mid surface color. The draw paths pass
' whatever base they receive through CleanShadowColor again, and SafeDisposeImage is how every
' cached bitmap is released.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.Values.Color

Namespace ZenleNor.Rendering
    Partial Friend NotInheritable Class DRAVOLIOShadowPainter
        Implements IDisposable

        ''' <summary>
        ''' Hue is measured in degrees within [0, 360), and saturation and lightness within [0, 1].
        ''' The private constructor leaves only the Shared members usable.
        ''' </summary>
        Private NotInheritable Class HslMath
            Private Sub New()
            End Sub

            Friend Shared Function Clamp01(v As Single) As Single
                If v < 0.0F Then Return 0.0F
                If v > 1.0F Then Return 1.0F
                Return v
            End Function

            ''' <summary>
            ''' Adds or subtracts whole turns until the hue lies in [0, 360); e.g. -30 becomes 330
            ''' and 725 becomes 5.
            ''' </summary>
            Friend Shared Function WrapHue(h As Single) As Single
                Do While h < 0.0F
                    h += 360.0F
                Loop

                Do While h >= 360.0F
                    h -= 360.0F
                Loop

                Return h
            End Function

            ''' <summary>
            ''' Signed hue change that goes the short way around the circle, within ±180. Example:
            ''' from 350 to 10 the raw difference is -340, which becomes 20.
            ''' </summary>
            Friend Shared Function HueShortestDelta(fromHue As Single, toHue As Single) As Single
                Dim d As Single = toHue - fromHue

                If d > 180.0F Then d -= 360.0F
                If d < -180.0F Then d += 360.0F

                Return d
            End Function

            ''' <summary>
            ''' Hexagonal conversion from 8-bit channels. Grays, with a channel spread of at most
            ''' 0.00001, return hue 0 and saturation 0. The floored denominator keeps near-black and
            ''' near-white from dividing by zero. Example: 255,0,0 gives l 0.5, s 1, h 0.
            ''' </summary>
            Friend Shared Sub RgbToHsl(c As SKColor, ByRef h As Single, ByRef s As Single, ByRef l As Single)
                Dim r As Single = CSng(c.Red) / 255.0F
                Dim g As Single = CSng(c.Green) / 255.0F
                Dim b As Single = CSng(c.Blue) / 255.0F

                Dim mx As Single = Math.Max(r, Math.Max(g, b))
                Dim mn As Single = Math.Min(r, Math.Min(g, b))
                Dim d As Single = mx - mn

                l = (mx + mn) * 0.5F

                If d <= 0.00001F Then
                    h = 0.0F
                    s = 0.0F
                    Exit Sub
                End If

                Dim denom As Single = 1.0F - Math.Abs(2.0F * l - 1.0F)
                s = d / Math.Max(0.00001F, denom)

                If mx = r Then
                    ' Mod keeps the sign of (g - b) / d, so a negative sector value is turned into
                    ' a positive hue after scaling by 60.
                    h = (g - b) / d Mod 6.0F
                ElseIf mx = g Then
                    h = ((b - r) / d) + 2.0F
                Else
                    h = ((r - g) / d) + 4.0F
                End If

                h *= 60.0F
                If h < 0.0F Then h += 360.0F
            End Sub

            ''' <summary>
            ''' Inverse of RgbToHsl that wraps the hue and clamps the other inputs first, so
            ''' out-of-range values are tolerated. Chroma c and the second component x are placed by
            ''' 60-degree sector, and the lightness offset m is added to each channel. Example: h
            ''' 120, s 1, l 0.5 gives c 1, x 0, m 0, falls in the 120 to 180 case and yields
            ''' 0,255,0.
            ''' </summary>
            Friend Shared Function HslToRgb(h As Single, s As Single, l As Single, a As Byte) As SKColor
                h = WrapHue(h)
                s = Clamp01(s)
                l = Clamp01(l)

                Dim c As Single = (1.0F - Math.Abs(2.0F * l - 1.0F)) * s
                Dim x As Single = c * (1.0F - Math.Abs(h / 60.0F Mod 2.0F - 1.0F))
                Dim m As Single = l - c * 0.5F

                Dim rr As Single
                Dim gg As Single
                Dim bb As Single

                Select Case True
                    Case h < 60.0F
                        rr = c : gg = x : bb = 0.0F
                    Case h < 120.0F
                        rr = x : gg = c : bb = 0.0F
                    Case h < 180.0F
                        rr = 0.0F : gg = c : bb = x
                    Case h < 240.0F
                        rr = 0.0F : gg = x : bb = c
                    Case h < 300.0F
                        rr = x : gg = 0.0F : bb = c
                    Case Else
                        rr = c : gg = 0.0F : bb = x
                End Select

                ' Channels are clamped to 0..255 before CByte, so a rounding overshoot can never
                ' overflow the byte.
                Dim r As Integer = Clamp255(CInt(Math.Round((rr + m) * 255.0F)))
                Dim g As Integer = Clamp255(CInt(Math.Round((gg + m) * 255.0F)))
                Dim b As Integer = Clamp255(CInt(Math.Round((bb + m) * 255.0F)))

                Return New SKColor(CByte(r), CByte(g), CByte(b), a)
            End Function

            Private Shared Function Clamp255(v As Integer) As Integer
                If v < 0 Then Return 0
                If v > 255 Then Return 255
                Return v
            End Function
        End Class

        ''' <summary>
        ''' The image field is taken ByRef so the caller's field is cleared even when Dispose
        ''' throws. Failures go to the exception silencer instead of escaping into a paint call.
        ''' </summary>
        Private Shared Sub SafeDisposeImage(ByRef img As SKImage)
            If img Is Nothing Then Exit Sub

            Try
                img.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, , NameOf(SafeDisposeImage), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\Shadow\Painting\DRAVOLIOShadowPainter.Color.vb", 20)
            Finally
                img = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Fallback chain: no theme, or a transparent theme ShadowBase, uses the library default. A
        ''' transparent cold tint means plain cleaning with saturation capped at 0.12. Otherwise the
        ''' color gets a mild hue mix toward the tint.
        ''' </summary>
        Private Shared Function ResolveShadowBase(surfaceTheme As Theming.IMASFoundationSurfaceTheme) As SKColor
            Dim fallback As SKColor = ZenleNor.Values.Color.Core.ShadowBase
            If surfaceTheme Is Nothing Then Return fallback

            Dim tintedBase As SKColor = surfaceTheme.ShadowBase
            If tintedBase.Alpha = 0 Then tintedBase = fallback

            Dim cold As SKColor = surfaceTheme.BackgroundColdTint
            If cold.Alpha = 0 Then Return CleanShadowColor(tintedBase, 0.12F)

            ' Theme ShadowBase stays the dominant anchor. Background only contributes a cold hue push.
            Return MixShadowHueHsl(tintedBase, cold, 0.12F, 0.1F, 0.04F)
        End Function

        ''' <summary>
        ''' Keeps the hue and cuts saturation to 42%, bounded to at least 0.02 and at most satMax.
        ''' Lightness is clamped to [0.06, 0.18], and alpha is always 255. Example: s 0.5 and l 0.5
        ''' with satMax 0.12 give s = min(0.21, 0.12) = 0.12 and l = 0.18.
        ''' </summary>
        Private Shared Function CleanShadowColor(c As SKColor, satMax As Single) As SKColor
            Dim h As Single
            Dim s As Single
            Dim l As Single
            HslMath.RgbToHsl(c, h, s, l)

            satMax = HslMath.Clamp01(satMax)
            s = Math.Min(Math.Max(0.02F, s * 0.42F), satMax)
            l = Math.Max(0.06F, Math.Min(l, 0.18F))

            Return HslMath.HslToRgb(h, s, l, 255)
        End Function

        ''' <summary>
        ''' Moves the base hue huePull of the way toward the tint by the shorter arc. Saturation
        ''' becomes 38% of the base, capped at satTarget. Lightness moves lightPull toward the
        ''' tint's lightness and is capped at 0.22. Example: hues 200 and 220 with pull 0.12 give
        ''' 202.4; lightness 0.1 toward 0.9 with pull 0.04 gives 0.132.
        ''' </summary>
        Private Shared Function MixShadowHueHsl(shadowBase As SKColor, coldTint As SKColor, huePull As Single, satTarget As Single, lightPull As Single) As SKColor
            huePull = HslMath.Clamp01(huePull)
            satTarget = HslMath.Clamp01(satTarget)
            lightPull = HslMath.Clamp01(lightPull)

            Dim baseH As Single
            Dim baseS As Single
            Dim baseL As Single
            HslMath.RgbToHsl(shadowBase, baseH, baseS, baseL)

            Dim coldH As Single
            Dim coldS As Single
            Dim coldL As Single
            HslMath.RgbToHsl(coldTint, coldH, coldS, coldL)

            Dim dh As Single = HslMath.HueShortestDelta(baseH, coldH)
            Dim h As Single = HslMath.WrapHue(baseH + dh * huePull)
            Dim s As Single = Math.Min(satTarget, Math.Max(0.0F, baseS * 0.38F))
            Dim l As Single = baseL + (coldL - baseL) * lightPull

            l = Math.Min(HslMath.Clamp01(l), 0.22F)

            Return HslMath.HslToRgb(h, s, l, 255)
        End Function

        ''' <summary>
        ''' Scales the mid surface lightness to 16%, kept within [0.05, 0.20], and its saturation to
        ''' 28%, kept within [0.03, 0.12]; e.g. l 0.9 becomes 0.144. A missing theme or transparent
        ''' SurfaceMid returns the library default.
        ''' </summary>
        Friend Shared Function ShadowBase_FromSurface(surfaceTheme As Theming.IMASFoundationSurfaceTheme) As SKColor
            If surfaceTheme Is Nothing OrElse surfaceTheme.SurfaceMid.Alpha = 0 Then
                Return ZenleNor.Values.Color.Core.ShadowBase
            End If

            Dim h As Single
            Dim s As Single
            Dim l As Single
            HslMath.RgbToHsl(surfaceTheme.SurfaceMid, h, s, l)

            l = Math.Max(0.05F, Math.Min(0.20F, l * 0.16F))
            s = Math.Max(0.03F, Math.Min(0.12F, s * 0.28F))

            Return HslMath.HslToRgb(h, s, l, 255)
        End Function

    End Class


End Namespace
