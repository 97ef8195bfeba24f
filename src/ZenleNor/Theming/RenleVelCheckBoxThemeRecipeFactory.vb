' Builds the check box theme recipe from a foundation. Label colors come from the foundation's
' text palette. The selected fill, ring and glow come from the interaction palette, with brand
' colors as fallbacks.
Imports SkiaSharp

Imports ZenleNor.Values

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelCheckBoxThemeRecipeFactory
        Private Sub New()
        End Sub

        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As CheckBoxThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            ' Label colors are read first. A foundation without TextColors therefore fails with
            ' InvalidOperationException before any interaction color is read.
            Dim lbl As SelectionLabelTheme = BuildSharedLabelTheme(foundation)
            Dim selectedFill As SKColor = foundation.Interaction.Selected.Fill.Color
            ' A fully transparent (alpha 0) selected fill or ring is replaced by BrandPrimary or
            ' BrandPrimaryStrong respectively.
            If selectedFill.Alpha = 0 Then selectedFill = foundation.Brand.BrandPrimary
            Dim selectedRing As SKColor = foundation.Interaction.Selected.Ring.Color
            If selectedRing.Alpha = 0 Then selectedRing = foundation.Brand.BrandPrimaryStrong
            ' The glow uses the ring after the fallback above. It is mixed with white at 0.45 and
            ' then clamped by ConstrainPerceptual to the ranges 0.62–0.94 and 0.02–0.08.
            Dim selectedGlow As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(selectedRing, SKColors.White, 0.45F), 0.62F, 0.94F, 0.02F, 0.08F)
            Dim text As DRAVOLIOCheckBoxTextTheme = New DRAVOLIOCheckBoxTextTheme(lbl.NormalText, lbl.DisabledText)
            Dim selection As DRAVOLIOCheckBoxSelectionTheme = New DRAVOLIOCheckBoxSelectionTheme(selectedFill, selectedRing, selectedGlow)

            Return New CheckBoxThemeRecipe(text, selection)
        End Function

        ''' <summary>
        ''' Throws ArgumentNullException for a null foundation and InvalidOperationException when
        ''' TextColors is missing.
        ''' </summary>
        Friend Shared Function BuildSharedLabelTheme(ByVal foundation As IJalriRexFoundation) As SelectionLabelTheme
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim textColors As IMASTextColorTheme = foundation.TextColors
            If textColors Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If

            Return New SelectionLabelTheme(textColors.PrimaryText, textColors.DisabledText)
        End Function
    End Class

End Namespace
