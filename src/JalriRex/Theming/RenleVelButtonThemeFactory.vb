Option Strict On
Option Explicit On

Namespace JalriRex.Theming
    Friend NotInheritable Class RenleVelButtonThemeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the DRAVOLIO and Tal themes from the same foundation. An invalid recipe for either
        ''' throws from the ButtonPersonalityTheme constructor, so no theme is returned.
        ''' </summary>
        Public Shared Function Create(foundation As IThemeFoundation) As IButtonTheme
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Dim dravolioRecipe As ButtonPersonalityThemeRecipe = RenleVelButtonThemeRecipeFactory.Create(
            foundation,
            RenleVelButtonRecipeKind.Dravolio
        )

            Dim talRecipe As ButtonPersonalityThemeRecipe = RenleVelButtonThemeRecipeFactory.Create(
            foundation,
            RenleVelButtonRecipeKind.Tal
        )

            Dim dravolioPersonalityTheme As New ButtonPersonalityTheme(dravolioRecipe)
            Dim talPersonalityTheme As New ButtonPersonalityTheme(talRecipe)

            Return New ButtonTheme(dravolioPersonalityTheme, talPersonalityTheme)
        End Function
    End Class
End Namespace
