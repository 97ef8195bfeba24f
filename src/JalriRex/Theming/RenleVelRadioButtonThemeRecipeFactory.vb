' Builds the radio button recipe. Label text comes from the check box factory's shared label
' theme, so both controls use the same text colours. The selection fill, ring and dot come from
' the foundation's selected interaction state, with brand colours as fallbacks.
Imports SkiaSharp
Imports JalriRex.Values

Namespace JalriRex.Theming
''' <summary>
''' RenleVel signature radio button recipe.
''' </summary>
Friend NotInheritable Class RenleVelRadioButtonThemeRecipeFactory

    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As RadioButtonThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim sharedLabelTheme As SelectionLabelTheme = RenleVelCheckBoxThemeRecipeFactory.BuildSharedLabelTheme(foundation)
        Dim selectionFill As SKColor = foundation.Interaction.Selected.Fill.Color
        ' A selected fill with alpha 0 is treated as unset and replaced by BrandPrimary; the ring
        ' below does the same with BrandPrimaryStrong.
        If selectionFill.Alpha = 0 Then selectionFill = foundation.Brand.BrandPrimary

        Dim selectionRing As SKColor = foundation.Interaction.Selected.Ring.Color
        If selectionRing.Alpha = 0 Then selectionRing = foundation.Brand.BrandPrimaryStrong

        ' The dot is derived from the ring after the ring's fallback has been applied, so an unset
        ' ring still produces a dot from BrandPrimaryStrong.
        Dim selectionDot As SKColor = ThemeColorStyling.ConstrainPerceptual(
            ColorMath.Mix(selectionRing, SKColors.White, 0.34F),
            0.56F,
            0.9F,
            0.02F,
            0.075F)

        Dim sharedTextTheme As New RadioButtonTextTheme(
            sharedLabelTheme.NormalText,
            sharedLabelTheme.DisabledText)

        Dim sharedSelectionTheme As New RadioButtonSelectionTheme(
            selectionFill,
            selectionRing,
            selectionDot)

        Return New RadioButtonThemeRecipe(
            sharedTextTheme,
            sharedSelectionTheme)
    End Function

End Class
End Namespace
