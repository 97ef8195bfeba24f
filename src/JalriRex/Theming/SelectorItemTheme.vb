' Exposes the four parts of a selector item recipe through ISelectorItemTheme: core, title, badge
' and chip. The Friend constructor limits construction to code inside the assembly, always from a
' SelectorItemThemeRecipe. The recipe's structure parts are copied into this instance's fields at
' that moment.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    Public NotInheritable Class SelectorItemTheme
        Implements ISelectorItemTheme

        Private ReadOnly _core As SelectorItemCoreTheme
        Private ReadOnly _title As SelectorItemTitleTheme
        Private ReadOnly _badge As SelectorItemBadgeTheme
        Private ReadOnly _chip As SelectorItemChipTheme

        Friend Sub New(recipe As SelectorItemThemeRecipe)
            ' The recipe is the only reference that can be Nothing. The four parts are structures,
            ' so no further checks follow.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            _core = recipe.Core
            _title = recipe.Title
            _badge = recipe.Badge
            _chip = recipe.Chip
        End Sub

        Public ReadOnly Property Core As SelectorItemCoreTheme Implements ISelectorItemTheme.Core
            Get
                Return _core
            End Get
        End Property

        Public ReadOnly Property Title As SelectorItemTitleTheme Implements ISelectorItemTheme.Title
            Get
                Return _title
            End Get
        End Property

        Public ReadOnly Property Badge As SelectorItemBadgeTheme Implements ISelectorItemTheme.Badge
            Get
                Return _badge
            End Get
        End Property

        Public ReadOnly Property Chip As SelectorItemChipTheme Implements ISelectorItemTheme.Chip
            Get
                Return _chip
            End Get
        End Property
    End Class

End Namespace
