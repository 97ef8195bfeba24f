Imports ZenleNor.Values
Imports SkiaSharp


Namespace ZenleNor.Theming

    ''' <summary>
    ''' ThemeColorStyling — Private-use tint/chrome helpers (architectural bars, panel formwork, clock chrome).
    ''' Prefer DRAVOLIO API for OKLCH constraints and semantic blends in application code.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeColorStyling

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Clamps lightness and chroma in OKLCH and keeps hue and the original alpha. Reversed
        ''' bounds are swapped rather than rejected. Example: L 0.9 with bounds 0.8 and 0.2 becomes
        ''' 0.8.
        ''' </summary>
        Friend Shared Function ConstrainPerceptual(c As SKColor, minLightness As Single, maxLightness As Single,
                                                   minChroma As Single, maxChroma As Single) As SKColor
            Dim oklch = ColorMath.ToOklch(c)
            If minLightness > maxLightness Then
                Dim tmp = minLightness
                minLightness = maxLightness
                maxLightness = tmp
            End If
            If minChroma > maxChroma Then
                Dim tmp = minChroma
                minChroma = maxChroma
                maxChroma = tmp
            End If
            oklch.L = Math.Max(minLightness, Math.Min(maxLightness, oklch.L))
            ' Negative chroma bounds are raised to zero. Example: bounds -0.1 and 0.05 clamp C
            ' 0.08 to 0.05.
            oklch.C = Math.Max(Math.Max(0F, minChroma), Math.Min(Math.Max(0F, maxChroma), oklch.C))
            Return ColorMath.FromOklch(oklch, c.Alpha)
        End Function

        ''' <summary>
        ''' Applies a subtle theme-aware lift that keeps hover states expensive-looking
        ''' instead of dropping to unrelated near-white values.
        ''' </summary>
        Friend Shared Function SoftHighlight(baseColor As SKColor,
                                             Optional lift As Single = 0.018F,
                                             Optional chromaScale As Single = 0.82F,
                                             Optional coolHueDegrees As Single = 235.0F) As SKColor
            Dim oklch = ColorMath.ToOklch(baseColor)
            ' Lightness is clamped to 0..1, so a large lift saturates at white instead of
            ' overflowing.
            oklch.L = Math.Max(0F, Math.Min(1F, oklch.L + lift))
            oklch.C = Math.Max(0F, oklch.C * Math.Max(0F, chromaScale))
            ' Below this chroma the color is near gray and its hue carries no meaning. The else
            ' branch takes the cool hue outright instead of nudging it.
            If oklch.C > 0.003F Then
                Dim hueDelta = coolHueDegrees - oklch.H
                If hueDelta > 180F Then hueDelta -= 360F
                If hueDelta < -180F Then hueDelta += 360F
                ' Moves 18% along the shorter arc. Example: H 10, cool 235 gives delta 225,
                ' wrapped to -135, so H becomes -14.3, normalized to 345.7.
                oklch.H = NormalizeHueDegrees(oklch.H + (hueDelta * 0.18F))
            Else
                oklch.H = NormalizeHueDegrees(coolHueDegrees)
            End If
            Return ColorMath.FromOklch(oklch, baseColor.Alpha)
        End Function

        Private Shared Function NormalizeHueDegrees(h As Single) As Single
            ' NaN or infinite hue maps to 0. Mod keeps the sign of its input, so negatives need
            ' the added 360.
            If Single.IsNaN(h) OrElse Single.IsInfinity(h) Then Return 0.0F
            Dim hue = h Mod 360.0F
            If hue < 0.0F Then hue += 360.0F
            Return hue
        End Function

        ''' <summary>
        ''' Creates the recessed architectural bar tone used for both system bars: a near-white
        ''' application base, restrained dusty-blue lift, and a thin cool tint so the chrome
        ''' reads lively rather than hospital-grade.
        ''' </summary>
        Friend Shared Function CreateArchitecturalBarTone(baseColor As SKColor, coolTint As SKColor, liftAmount As Single,
                                                          coolAmount As Single, opacity As Byte) As SKColor
            ' Lift toward white comes first, then the cool tint, so the tint is not diluted by the
            ' lift. The given opacity replaces any input alpha.
            Dim lifted = ColorMath.Mix(baseColor, SKColors.White, liftAmount)
            Return ColorMath.Mix(lifted, coolTint, coolAmount).WithAlpha(opacity)
        End Function

        Friend Shared Function CreateSemanticTint(baseColor As SKColor, semanticColor As SKColor, mixAmount As Single,
                                                  minLightness As Single, maxLightness As Single,
                                                  minChroma As Single, maxChroma As Single,
                                                  opacity As Byte) As SKColor
            ' The constraint runs after the blend, so the limits hold whatever semantic color is
            ' mixed in. Alpha is applied last because the constraint keeps the blended alpha.
            Dim blended = ColorMath.Mix(baseColor, semanticColor, mixAmount)
            Dim constrained = ConstrainPerceptual(blended, minLightness, maxLightness, minChroma, maxChroma)
            Return constrained.WithAlpha(opacity)
        End Function
    End Class
End Namespace
