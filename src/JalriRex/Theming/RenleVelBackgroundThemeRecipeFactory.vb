' Builds a BackgroundThemeRecipe from the two background colors of a ThemeColors and the numeric
' settings of the surface intensity profile resolved for a preset. It is a static helper that is
' never instantiated.
Option Strict On
Option Explicit On

Namespace JalriRex.Theming
    Friend NotInheritable Class RenleVelBackgroundThemeRecipeFactory
        Private Sub New()
        End Sub

        Friend Shared Function Create(colors As ThemeColors, preset As JalriRex.Values.SurfaceIntensityProfiles.ThemePreset) As BackgroundThemeRecipe
            If colors Is Nothing Then Throw New ArgumentNullException(NameOf(colors))

            ' The preset alone decides the gradient, vignette, noise and overlay settings, and
            ' colors supplies only the two background colors. Two presets used with the same
            ' colors therefore differ only in these numbers.
            Dim profile = JalriRex.Values.SurfaceIntensityProfiles.ResolveBackground(preset)

            ' Arguments are positional, so profile values must stay in the order the
            ' BackgroundThemeRecipe constructor expects; where neighbouring values share a type, a
            ' swap compiles unnoticed.
            Return New BackgroundThemeRecipe(
            colors.BackgroundDefault,
            colors.BackgroundSecondary,
            profile.TopLift,
            profile.BottomCool,
            profile.VignetteAlpha,
            profile.NoiseEnabled,
            profile.NoiseAlpha,
            profile.NoiseFrequency,
            profile.NoiseOctaves,
            profile.OverlayTintStrength,
            profile.OverlayTintMix,
            profile.OverlayGrainAlpha,
            profile.OverlayGrainScale,
            profile.OverlayNoiseFrequency,
            profile.OverlayNoiseOctaves,
            profile.VignetteRadiusFactor,
            profile.TopGlowHeightBias,
            profile.VignetteCenterLiftMul,
            profile.VignetteInnerStopBase,
            profile.VignetteInnerStopLiftMul,
            profile.VignetteInnerStopMax
        )
        End Function
    End Class
End Namespace
