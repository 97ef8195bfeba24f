' Builds a cards theme from a CardsThemeRecipe by copying its two palettes into a
' DRAVOLIOCardsVisualSet. The Visuals property then hands that set out through IMASCardsTheme.
#Region "Imports"

Imports System.ComponentModel

#End Region

Namespace ZenleNor.Theming

#Region "Theme"

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class CardsTheme
        Implements IMASCardsTheme

#Region "Constructor"

        Friend Sub New(ByVal recipe As CardsThemeRecipe)

            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' Both palettes are structures, so they are copied by value here. The theme keeps its
            ' own copy and never consults the recipe again.
            _visuals = New DRAVOLIOCardsVisualSet(recipe.DefaultPalette, recipe.SecondaryPalette)

        End Sub

#End Region

#Region "Backing Fields"

        Private ReadOnly _visuals As DRAVOLIOCardsVisualSet

#End Region

#Region "Properties - Implementation"

        ''' <summary>
        ''' Returns the structure by value, so each caller receives a copy and cannot alter the
        ''' theme's stored set.
        ''' </summary>
        Public ReadOnly Property Visuals As DRAVOLIOCardsVisualSet Implements IMASCardsTheme.Visuals
            Get
                Return _visuals
            End Get
        End Property

#End Region

    End Class

#End Region

#Region "Visual Structures"

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOCardsVisualSet

        Friend ReadOnly DefaultPalette As CardVisualPalette
        Friend ReadOnly SecondaryPalette As CardVisualPalette

        Friend Sub New(ByVal defaultPalette As CardVisualPalette,
                       ByVal secondaryPalette As CardVisualPalette)

            Me.DefaultPalette = defaultPalette
            Me.SecondaryPalette = secondaryPalette

        End Sub

    End Structure

#End Region

End Namespace
