' Holds shared colour helpers that adjust SKColors in OKLCH space (lightness, chroma, hue) or by
' mixing them with other colours. Each helper converts the colour, changes it, and converts it
' back, keeping the input's alpha unless it sets an explicit opacity. The tint helpers chain Mix
' into ConstrainPerceptual or WithAlpha, so they depend on both the ColorMath conversions and Mix.
Imports SkiaSharp
Imports JalriRex.Values.ColorMath
Namespace JalriRex.Theming
Public NotInheritable Class ThemeColorStyling
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Bounds given in reverse are swapped instead of rejected. For example, min 0.8 and max 0.2
    ''' act as the range 0.2–0.8, so an L of 0.9 becomes 0.8.
    ''' </summary>
    Public Shared Function ConstrainPerceptual(c As SKColor, minLightness As Single, maxLightness As Single, minChroma As Single, maxChroma As Single) As SKColor
        Dim oklch As OklchColor = ToOklch(c)
        If minLightness > maxLightness Then
            Dim t = minLightness
            minLightness = maxLightness
            maxLightness = t
        End If

        If minChroma > maxChroma Then
            Dim t = minChroma
            minChroma = maxChroma
            maxChroma = t
        End If

        oklch.L = Math.Max(minLightness, Math.Min(maxLightness, oklch.L))
        ' Both chroma bounds are floored at 0 first, so a negative minimum can never produce a
        ' negative chroma. Hue is left unchanged.
        oklch.C = Math.Max(Math.Max(0.0F, minChroma), Math.Min(Math.Max(0.0F, maxChroma), oklch.C))

        Return FromOklch(oklch, c.Alpha)
    End Function

    Public Shared Function SoftHighlight(baseColor As SKColor, Optional lift As Single = 0.018F, Optional chromaScale As Single = 0.82F, Optional coolHueDegrees As Single = 235.0F) As SKColor
        Dim oklch As OklchColor = ToOklch(baseColor)
        oklch.L = Math.Max(0.0F, Math.Min(1.0F, oklch.L + lift))
        oklch.C = Math.Max(0.0F, oklch.C * Math.Max(0.0F, chromaScale))
        ' Hue is meaningless for nearly grey colours. Below a chroma of 0.003 the hue is set
        ' straight to the cool hue. Above it, the hue moves 18% of the way along the shorter arc.
        ' For example, H=30 with cool=235 gives delta 205, which wraps to −155, so H becomes
        ' 30−27.9=2.1.
        If oklch.C > 0.003F Then
            Dim delta = coolHueDegrees - oklch.H
            If delta > 180.0F Then delta -= 360.0F
            If delta < -180.0F Then delta += 360.0F
            oklch.H = NormalizeHueDegrees(oklch.H + delta * 0.18F)
        Else
            oklch.H = NormalizeHueDegrees(coolHueDegrees)
        End If
        Return FromOklch(oklch, baseColor.Alpha)
    End Function

    Private Shared Function NormalizeHueDegrees(h As Single) As Single
        If Single.IsNaN(h) OrElse Single.IsInfinity(h) Then Return 0.0F
        ' In VB, Mod keeps the sign of the dividend, so negative results need one +360. For
        ' example, −27.9 becomes 332.1. NaN and infinity fall back to 0.
        Dim value = h Mod 360.0F
        If value < 0.0F Then value += 360.0F
        Return value
    End Function

    ''' <summary>
    ''' Two mixes run in order. The base is first lifted toward white by liftAmount, and then that
    ''' result is pulled toward coolTint by coolAmount. The alpha is replaced outright by opacity.
    ''' </summary>
    Public Shared Function CreateArchitecturalBarTone(baseColor As SKColor, coolTint As SKColor, liftAmount As Single, coolAmount As Single, opacity As Byte) As SKColor
        Dim lifted = Mix(baseColor, SKColors.White, liftAmount)
        Return Mix(lifted, coolTint, coolAmount).WithAlpha(opacity)
    End Function

    ''' <summary>
    ''' The mix is done first and then clamped to the perceptual ranges, so mixAmount sets the
    ''' direction while the bounds cap how light or saturated the tint can become.
    ''' </summary>
    Public Shared Function CreateSemanticTint(baseColor As SKColor, semanticColor As SKColor, mixAmount As Single, minLightness As Single, maxLightness As Single, minChroma As Single, maxChroma As Single, opacity As Byte) As SKColor
        Dim tinted = Mix(baseColor, semanticColor, mixAmount)
        Return ConstrainPerceptual(tinted, minLightness, maxLightness, minChroma, maxChroma).WithAlpha(opacity)
    End Function
End Class
End Namespace
