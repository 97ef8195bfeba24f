' Builds the check-box recipe. Label colours come from the foundation's text colours, and the
' check fill and ring come from its selected interaction state. When that state is fully
' transparent, brand colours are used instead, and the glyph colour is then derived from whichever
' ring colour results.
Option Explicit On
Option Strict On

Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Theming
    ''' <summary>
    ''' Builds the RenleVel check-box personality recipe from a theme foundation.
    ''' </summary>
    Friend NotInheritable Class RenleVelCheckBoxThemeRecipeFactory
        Private Sub New()
        End Sub

        Public Shared Function Create(foundation As IThemeFoundation) As CheckBoxThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            ' The label helper throws if TextColors is Nothing, before any check colour is read.
            Dim label = BuildSharedLabelTheme(foundation)

            Dim checkFillColor = foundation.Interaction.Selected.Fill.Color
            ' An alpha of 0 means the selected state would paint nothing, so the fill falls back
            ' to BrandPrimary; the ring below falls back to BrandPrimaryStrong the same way.
            If checkFillColor.Alpha = 0 Then
                checkFillColor = foundation.Brand.BrandPrimary
            End If
            Dim checkRingColor = foundation.Interaction.Selected.Ring.Color
            If checkRingColor.Alpha = 0 Then
                checkRingColor = foundation.Brand.BrandPrimaryStrong
            End If
            ' This runs after the ring fallback, so a transparent selected ring still yields a
            ' glyph based on BrandPrimaryStrong. The ring is mixed 45% toward white and then
            ' passed through ConstrainPerceptual with fixed bounds.
            Dim checkGlyphColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.Mix(checkRingColor, SkiaSharp.SKColors.White, 0.45F),
                0.62F,
                0.94F,
                0.02F,
                0.08F)

            Dim textTheme = New CheckBoxTextTheme(
                label.NormalText,
                label.DisabledText)
            Dim selectionTheme = New CheckBoxSelectionTheme(checkFillColor, checkRingColor, checkGlyphColor)

            Return New CheckBoxThemeRecipe(textTheme, selectionTheme)
        End Function

        ''' <summary>
        ''' The helper is Friend so other factories in the assembly can reuse the same label
        ''' colours: PrimaryText when normal and DisabledText when disabled.
        ''' </summary>
        Friend Shared Function BuildSharedLabelTheme(foundation As IThemeFoundation) As SelectionLabelTheme
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            If foundation.TextColors Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If

            Return New SelectionLabelTheme(
                foundation.TextColors.PrimaryText,
                foundation.TextColors.DisabledText)
        End Function
    End Class
End Namespace
