' Flattens a ButtonPersonalityThemeRecipe into twelve read-only slots: a surface, text and
' interaction theme for each of the default, primary, subtle and danger variants. The constructor
' validates the whole recipe before copying anything, so a partly built theme is never returned.
' ButtonTheme later reads these slots by intent.
Option Strict On
Option Explicit On

Namespace JalriRex.Theming
    Friend NotInheritable Class ButtonPersonalityTheme
        Public ReadOnly Property DefaultSurface As ButtonSurfaceTheme
        Public ReadOnly Property PrimarySurface As ButtonSurfaceTheme
        Public ReadOnly Property SubtleSurface As ButtonSurfaceTheme
        Public ReadOnly Property DangerSurface As ButtonSurfaceTheme

        Public ReadOnly Property DefaultText As ButtonTextTheme
        Public ReadOnly Property PrimaryText As ButtonTextTheme
        Public ReadOnly Property SubtleText As ButtonTextTheme
        Public ReadOnly Property DangerText As ButtonTextTheme

        Public ReadOnly Property DefaultInteraction As ButtonInteractionTheme
        Public ReadOnly Property PrimaryInteraction As ButtonInteractionTheme
        Public ReadOnly Property SubtleInteraction As ButtonInteractionTheme
        Public ReadOnly Property DangerInteraction As ButtonInteractionTheme

        ''' <summary>
        ''' Checks run from the recipe itself, to each variant, to each variant's Interaction, and
        ''' the first missing piece throws with its path in the message.
        ''' </summary>
        Public Sub New(recipe As ButtonPersonalityThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            If recipe.Default Is Nothing Then Throw New InvalidOperationException("Recipe.Default is Nothing.")
            If recipe.Primary Is Nothing Then Throw New InvalidOperationException("Recipe.Primary is Nothing.")
            If recipe.Subtle Is Nothing Then Throw New InvalidOperationException("Recipe.Subtle is Nothing.")
            If recipe.Danger Is Nothing Then Throw New InvalidOperationException("Recipe.Danger is Nothing.")

            ' Only Interaction needs a check because it is a class reference; Surface and Text are
            ' structures and cannot be Nothing, so a variant built with default structures passes
            ' and yields zero-valued colors.
            If recipe.Default.Interaction Is Nothing Then Throw New InvalidOperationException("Recipe.Default.Interaction is Nothing.")
            If recipe.Primary.Interaction Is Nothing Then Throw New InvalidOperationException("Recipe.Primary.Interaction is Nothing.")
            If recipe.Subtle.Interaction Is Nothing Then Throw New InvalidOperationException("Recipe.Subtle.Interaction is Nothing.")
            If recipe.Danger.Interaction Is Nothing Then Throw New InvalidOperationException("Recipe.Danger.Interaction is Nothing.")

            ' Surface and Text are structures, so each assignment copies them out of the recipe,
            ' while the Interaction slots below share the recipe's objects.
            DefaultSurface = recipe.Default.Surface
            PrimarySurface = recipe.Primary.Surface
            SubtleSurface = recipe.Subtle.Surface
            DangerSurface = recipe.Danger.Surface

            DefaultText = recipe.Default.Text
            PrimaryText = recipe.Primary.Text
            SubtleText = recipe.Subtle.Text
            DangerText = recipe.Danger.Text

            DefaultInteraction = recipe.Default.Interaction
            PrimaryInteraction = recipe.Primary.Interaction
            SubtleInteraction = recipe.Subtle.Interaction
            DangerInteraction = recipe.Danger.Interaction
        End Sub
    End Class
End Namespace
