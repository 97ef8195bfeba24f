' Builds the toggle switch theme recipe from a foundation palette. Create checks the foundation
' and five parts, including interaction. It picks an active color through a fallback chain, plus a
' standard active color that falls back to it. Track colors blend neutrals, borders, disabled text
' or the active color and then set a fixed alpha. Thumb colors do the same with the surface top,
' border, disabled text and standard active color. Track, thumb and text themes are returned as
' one ToggleSwitchThemeRecipe.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelToggleSwitchThemeRecipeFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IJalriRexFoundation) As ToggleSwitchThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If
            If foundation.Brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If foundation.Neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If foundation.Surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            If foundation.TextColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            ' Interaction is required even though it is only read when BrandPrimary is fully
            ' transparent.
            If foundation.Interaction Is Nothing Then Throw New InvalidOperationException("Foundation.Interaction is Nothing.")

            ' In this fallback chain a color counts as missing when its alpha is 0, whatever its
            ' RGB. For example, a BrandPrimary of (10, 20, 30, 0) is replaced by the selected
            ' interaction fill; if that fill also has alpha 0, the fixed opaque color below is
            ' used.
            Dim activeColor As SKColor = foundation.Brand.BrandPrimary
            If activeColor.Alpha = 0 Then
                activeColor = foundation.Interaction.Selected.Fill.Color
            End If
            If activeColor.Alpha = 0 Then
                activeColor = New SKColor(78, 154, 255, 255)
            End If

            ' If BrandPrimaryStrong is fully transparent, the standard active color equals
            ' activeColor, so the thumb's active colors follow the same chain.
            Dim standardActiveColor As SKColor = foundation.Brand.BrandPrimaryStrong
            If standardActiveColor.Alpha = 0 Then
                standardActiveColor = activeColor
            End If

            ' Nine positional colors. Only the fourth to sixth come from activeColor, blended with
            ' white or black before their alpha is set, so a brand change moves only those three.
            Dim trackTheme As New DRAVOLIOToggleSwitchTrackTheme(
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(foundation.Neutrals.Surface1, SKColors.White, 0.08F),
                    118.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(foundation.Neutrals.Surface0, foundation.TextColors.MutedText, 0.1F),
                    132.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(foundation.Surface.BorderOuter, foundation.Surface.BorderInner, 0.35F),
                    96.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(activeColor, SKColors.White, 0.18F),
                    196.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(activeColor, SKColors.Black, 0.08F),
                    214.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(activeColor, SKColors.White, 0.1F),
                    188.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(foundation.Neutrals.Surface0, foundation.TextColors.DisabledText, 0.14F),
                    92.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(foundation.Neutrals.Surface1, foundation.TextColors.DisabledText, 0.18F),
                    100.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    foundation.TextColors.DisabledText,
                    72.0F
                )
            )

            ' Six thumb colors. The first is the surface top blended with white, with no alpha set
            ' afterwards. The third and fourth come from standardActiveColor, the third blended
            ' with white at 0.86.
            Dim thumbTheme As New DRAVOLIOToggleSwitchThumbTheme(
                ZenleNor.Values.ColorMath.Mix(foundation.Surface.SurfaceTop, SKColors.White, 0.48F),
                ZenleNor.Values.ColorMath.WithAlpha(
                    foundation.Surface.BorderOuter,
                    104.0F
                ),
                ZenleNor.Values.ColorMath.Mix(standardActiveColor, SKColors.White, 0.86F),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(standardActiveColor, SKColors.White, 0.18F),
                    176.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    ZenleNor.Values.ColorMath.Mix(foundation.TextColors.DisabledText, SKColors.White, 0.4F),
                    170.0F
                ),
                ZenleNor.Values.ColorMath.WithAlpha(
                    foundation.TextColors.DisabledText,
                    88.0F
                )
            )

            ' Text uses the foundation text colors unchanged, so it does not follow the active
            ' color.
            Dim textTheme As New DRAVOLIOToggleSwitchTextTheme(
                foundation.TextColors.PrimaryText,
                foundation.TextColors.DisabledText
            )

            Return New ToggleSwitchThemeRecipe(
                trackTheme,
                thumbTheme,
                textTheme
            )
        End Function

    End Class

End Namespace
