' Groups the default, primary, subtle and danger variant recipes of one button personality as
' input to ButtonPersonalityTheme.
Option Strict On
Option Explicit On

Namespace JalriRex.Theming
    Friend NotInheritable Class ButtonPersonalityThemeRecipe
        Public ReadOnly Property [Default] As ButtonVariantRecipe
        Public ReadOnly Property Primary As ButtonVariantRecipe
        Public ReadOnly Property Subtle As ButtonVariantRecipe
        Public ReadOnly Property Danger As ButtonVariantRecipe

        ''' <summary>
        ''' Nothing is checked here; a missing variant is accepted and rejected only when
        ''' ButtonPersonalityTheme is built from this recipe.
        ''' </summary>
        Public Sub New(
        ByVal [default] As ButtonVariantRecipe,
        ByVal primary As ButtonVariantRecipe,
        ByVal subtle As ButtonVariantRecipe,
        ByVal danger As ButtonVariantRecipe)

            Me.Default = [default]
            Me.Primary = primary
            Me.Subtle = subtle
            Me.Danger = danger
        End Sub
    End Class
End Namespace
