' Turns a shared theme foundation into the toggle switch recipe. After checking the foundation and
' five of its groups, it picks a checked accent through a fallback chain: the brand primary, then
' the interaction selected fill, then a fixed opaque color. Any candidate with alpha 0 counts as
' missing. The strong accent falls back to the resolved accent. Track and thumb colors are then
' mixed from neutrals, surface borders, text colors and the two accents, with explicit alphas.
Imports JalriRex.Theming
Imports JalriRex.Values.ColorMath
Imports SkiaSharp

Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelToggleSwitchThemeRecipeFactory

    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As ToggleSwitchThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        If foundation.Brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If

        If foundation.Neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If

        If foundation.Surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        If foundation.TextColors Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        If foundation.Interaction Is Nothing Then
            Throw New InvalidOperationException("Foundation.Interaction is Nothing.")
        End If

        Dim checkedAccent As SKColor = foundation.Brand.BrandPrimary
        ' Only an alpha of exactly 0 triggers the fallback; a brand primary with alpha 1 is kept.
        If checkedAccent.Alpha = 0 Then
            checkedAccent = foundation.Interaction.Selected.Fill.Color
        End If
        ' Checked again because the selected fill can also be fully transparent; the fixed color
        ' has alpha 255, so the chain ends with a non-transparent accent.
        If checkedAccent.Alpha = 0 Then
            checkedAccent = New SKColor(78, 154, 255, 255)
        End If

        ' Falls back to the already resolved accent, so the strong accent cannot end up with alpha
        ' 0 either.
        Dim checkedStrong As SKColor = foundation.Brand.BrandPrimaryStrong
        If checkedStrong.Alpha = 0 Then
            checkedStrong = checkedAccent
        End If

        ' Nine track colors in three groups of three: the first from neutrals and surface borders,
        ' the middle from the checked accent, the last from disabled text.
        Dim track As New ToggleSwitchTrackTheme(
            WithAlpha(Mix(foundation.Neutrals.Surface1, SKColors.White, 0.08F), 118F),
            WithAlpha(Mix(foundation.Neutrals.Surface0, foundation.TextColors.MutedText, 0.1F), 132F),
            WithAlpha(Mix(foundation.Surface.BorderOuter, foundation.Surface.BorderInner, 0.35F), 96F),
            WithAlpha(Mix(checkedAccent, SKColors.White, 0.18F), 196F),
            WithAlpha(Mix(checkedAccent, SKColors.Black, 0.08F), 214F),
            WithAlpha(Mix(checkedAccent, SKColors.White, 0.1F), 188F),
            WithAlpha(Mix(foundation.Neutrals.Surface0, foundation.TextColors.DisabledText, 0.14F), 92F),
            WithAlpha(Mix(foundation.Neutrals.Surface1, foundation.TextColors.DisabledText, 0.18F), 100F),
            WithAlpha(foundation.TextColors.DisabledText, 72F))

        ' Six thumb colors in pairs from surface, strong accent and disabled text; the first and
        ' third get no WithAlpha and keep whatever alpha Mix produces.
        Dim thumb As New ToggleSwitchThumbTheme(
            Mix(foundation.Surface.SurfaceTop, SKColors.White, 0.48F),
            WithAlpha(foundation.Surface.BorderOuter, 104F),
            Mix(checkedStrong, SKColors.White, 0.86F),
            WithAlpha(Mix(checkedStrong, SKColors.White, 0.18F), 176F),
            WithAlpha(Mix(foundation.TextColors.DisabledText, SKColors.White, 0.4F), 170F),
            WithAlpha(foundation.TextColors.DisabledText, 88F))

        Dim text As New ToggleSwitchTextTheme(
            foundation.TextColors.PrimaryText,
            foundation.TextColors.DisabledText)

        Return New ToggleSwitchThemeRecipe(track, thumb, text)
    End Function

End Class
End Namespace
