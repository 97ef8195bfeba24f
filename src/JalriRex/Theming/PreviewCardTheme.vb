' Exposes the preview card's four color groups through IPreviewCardTheme, built only from a
' PreviewCardThemeRecipe by code in the same assembly. The groups are structures, so the
' constructor stores copies of the recipe's values rather than shared references.
Imports System

Namespace JalriRex.Theming

    Public NotInheritable Class PreviewCardTheme
        Implements IPreviewCardTheme

        Private ReadOnly _shell As PreviewCardShellTheme
        Private ReadOnly _viewport As PreviewCardViewportTheme
        Private ReadOnly _toolbar As PreviewCardToolbarTheme
        Private ReadOnly _text As PreviewCardTextTheme

        Friend Sub New(recipe As PreviewCardThemeRecipe)
            ' Only the recipe needs a null check; its four groups are value types and cannot be
            ' Nothing.
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' Each assignment copies the structure, so the theme holds its own snapshot of the
            ' recipe's colors.
            Me._shell = recipe.Shell
            Me._viewport = recipe.Viewport
            Me._toolbar = recipe.Toolbar
            Me._text = recipe.Text
        End Sub

        Public ReadOnly Property Shell As PreviewCardShellTheme Implements IPreviewCardTheme.Shell
            Get
                Return Me._shell
            End Get
        End Property

        Public ReadOnly Property Viewport As PreviewCardViewportTheme Implements IPreviewCardTheme.Viewport
            Get
                Return Me._viewport
            End Get
        End Property

        Public ReadOnly Property Toolbar As PreviewCardToolbarTheme Implements IPreviewCardTheme.Toolbar
            Get
                Return Me._toolbar
            End Get
        End Property

        Public ReadOnly Property Text As PreviewCardTextTheme Implements IPreviewCardTheme.Text
            Get
                Return Me._text
            End Get
        End Property

    End Class

End Namespace
