' Builds the radio button recipe by reusing the check box factory's shared label theme, so both
' controls show the same label colors. Selection colors come from the foundation's Selected
' interaction state, with brand fallbacks.
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
Friend NotInheritable Class RenleVelRadioButtonThemeRecipeFactory
    Private Sub New()
    End Sub

    Friend Shared Function Create(
        ByVal foundation As IJalriRexFoundation) As RadioButtonThemeRecipe

        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim labelTheme As SelectionLabelTheme = RenleVelCheckBoxThemeRecipeFactory.BuildSharedLabelTheme(foundation)
        Dim selectedFill As SKColor = foundation.Interaction.Selected.Fill.Color
        ' An alpha of 0 means the interaction color is fully transparent, so BrandPrimary takes
        ' its place. The ring below falls back to BrandPrimaryStrong the same way.
        If selectedFill.Alpha = 0 Then
            selectedFill = foundation.Brand.BrandPrimary
        End If
        Dim ringColor As SKColor = foundation.Interaction.Selected.Ring.Color
        If ringColor.Alpha = 0 Then
            ringColor = foundation.Brand.BrandPrimaryStrong
        End If
        ' The dot is computed from ringColor after its fallback. A transparent ring color
        ' therefore still yields a dot derived from BrandPrimaryStrong.
        Dim dotColor As SKColor = ThemeColorStyling.ConstrainPerceptual(
            ColorMath.Mix(ringColor, SKColors.White, 0.34F),
            0.56F,
            0.9F,
            0.02F,
            0.075F)

        Dim radioButtonTextTheme As DRAVOLIORadioButtonTextTheme = New DRAVOLIORadioButtonTextTheme(
            labelTheme.NormalText,
            labelTheme.DisabledText)

        Dim radioButtonSelectionTheme As DRAVOLIORadioButtonSelectionTheme = New DRAVOLIORadioButtonSelectionTheme(
            selectedFill,
            ringColor,
            dotColor)

        Return New RadioButtonThemeRecipe(
            radioButtonTextTheme,
            radioButtonSelectionTheme)
    End Function
End Class
End Namespace
