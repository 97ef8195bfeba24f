' Holds the card visuals. A CardsThemeRecipe carries two CardVisualPalette values, and
' CardsTheme's Friend constructor packs them into a CardsVisualSet that it exposes through
' ICardsTheme. All of these types are immutable once built. Because the palettes and the set are
' structures, they are passed as values rather than shared references.
Option Strict On
Imports SkiaSharp

Namespace JalriRex.Theming
    Public NotInheritable Class CardsTheme
        Implements ICardsTheme

        ''' <summary>
        ''' This field is built once in the constructor, so Visuals returns the same palette pair
        ''' for the lifetime of the theme.
        ''' </summary>
        Private ReadOnly _visuals As CardsVisualSet
        Friend Sub New(recipe As CardsThemeRecipe)
            ' Only the recipe is checked; the palettes are structures, so they can never be
            ' Nothing, and their contents are not validated.
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            _visuals = New CardsVisualSet(recipe.DefaultPalette, recipe.SecondaryPalette)
        End Sub

        Public ReadOnly Property Visuals As CardsVisualSet Implements ICardsTheme.Visuals
            Get
                Return _visuals
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A default CardsVisualSet, made without its constructor, holds two default palettes in which
    ''' every color is all zero and every T value is 0.
    ''' </summary>
    Public Structure CardsVisualSet
        Friend ReadOnly DefaultPalette As CardVisualPalette
        Friend ReadOnly SecondaryPalette As CardVisualPalette

        Friend Sub New(defaultPalette As CardVisualPalette, secondaryPalette As CardVisualPalette)
            Me.DefaultPalette = defaultPalette
            Me.SecondaryPalette = secondaryPalette
        End Sub
    End Structure

    ''' <summary>
    ''' This is a plain value record with no checks: the eleven colors and the three accent T values
    ''' are stored exactly as given, with no range limit on the Single values.
    ''' </summary>
    Friend Structure CardVisualPalette
        Public ReadOnly SurfaceTop As SKColor
        Public ReadOnly SurfaceMid As SKColor
        Public ReadOnly SurfaceBot As SKColor
        Public ReadOnly Sheen As SKColor
        Public ReadOnly InnerShade As SKColor
        Public ReadOnly NoiseTint As SKColor
        Public ReadOnly BorderOuter As SKColor
        Public ReadOnly BorderInner As SKColor
        Public ReadOnly ShadowBase As SKColor
        Public ReadOnly ColdTint As SKColor
        Public ReadOnly AccentTint As SKColor
        Public ReadOnly AccentTopT As Single
        Public ReadOnly AccentMidT As Single
        Public ReadOnly AccentBotT As Single

        Public Sub New(surfaceTop As SKColor,
                       surfaceMid As SKColor,
                       surfaceBot As SKColor,
                       sheen As SKColor,
                       innerShade As SKColor,
                       noiseTint As SKColor,
                       borderOuter As SKColor,
                       borderInner As SKColor,
                       shadowBase As SKColor,
                       coldTint As SKColor,
                       accentTint As SKColor,
                       accentTopT As Single,
                       accentMidT As Single,
                       accentBotT As Single)
            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBot = surfaceBot
            Me.Sheen = sheen
            Me.InnerShade = innerShade
            Me.NoiseTint = noiseTint
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.ShadowBase = shadowBase
            Me.ColdTint = coldTint
            Me.AccentTint = accentTint
            Me.AccentTopT = accentTopT
            Me.AccentMidT = accentMidT
            Me.AccentBotT = accentBotT
        End Sub
    End Structure

    ''' <summary>
    ''' The recipe carries the two palettes until CardsTheme copies them into its CardsVisualSet; it
    ''' adds no validation of its own.
    ''' </summary>
    Friend NotInheritable Class CardsThemeRecipe
        Private ReadOnly _defaultPalette As CardVisualPalette
        Private ReadOnly _secondaryPalette As CardVisualPalette

        Public Sub New(defaultPalette As CardVisualPalette, secondaryPalette As CardVisualPalette)
            _defaultPalette = defaultPalette
            _secondaryPalette = secondaryPalette
        End Sub

        Public ReadOnly Property DefaultPalette As CardVisualPalette
            Get
                Return _defaultPalette
            End Get
        End Property

        Public ReadOnly Property SecondaryPalette As CardVisualPalette
            Get
                Return _secondaryPalette
            End Get
        End Property
    End Class
End Namespace
