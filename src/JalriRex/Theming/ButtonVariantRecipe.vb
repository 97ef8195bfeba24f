' Bundles the surface, text and interaction themes of one button variant for
' ButtonPersonalityThemeRecipe.
Option Strict On
Option Explicit On

Namespace JalriRex.Theming
    Friend NotInheritable Class ButtonVariantRecipe
        Public ReadOnly Property Surface As ButtonSurfaceTheme
        Public ReadOnly Property Text As ButtonTextTheme
        Public ReadOnly Property Interaction As ButtonInteractionTheme

        ''' <summary>
        ''' A Nothing interaction is accepted here and rejected later by ButtonPersonalityTheme.
        ''' </summary>
        Public Sub New(surface As ButtonSurfaceTheme, text As ButtonTextTheme, interaction As ButtonInteractionTheme)
            Me.Surface = surface
            Me.Text = text
            Me.Interaction = interaction
        End Sub
    End Class
End Namespace
