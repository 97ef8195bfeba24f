' Pairs two card palettes, a default and a secondary, for CardsTheme to copy into its visual set.
' CardVisualPalette is a value type holding eleven colors and three Single values, all ReadOnly
' and set only by its constructor, so a palette is fixed once made and travels by copy.
#Region "Imports"

Imports SkiaSharp

#End Region

Namespace ZenleNor.Theming

#Region "Recipe"

    ''' <summary>
    ''' Internal recipe for constructing a themed cards visual set.
    ''' </summary>
    Friend NotInheritable Class CardsThemeRecipe

#Region "Constructor"

        ''' <summary>
        ''' No null check is needed because both arguments are structures. A palette made with the
        ''' implicit parameterless constructor still passes, carrying each field's default value.
        ''' </summary>
        Friend Sub New(ByVal defaultPalette As CardVisualPalette,
                       ByVal secondaryPalette As CardVisualPalette)

            _defaultPalette = defaultPalette
            _secondaryPalette = secondaryPalette

        End Sub

#End Region

#Region "Backing Fields"

        ''' <summary>
        ''' ReadOnly and assigned only in the constructor, so the recipe's palettes never change
        ''' after construction.
        ''' </summary>
        Private ReadOnly _defaultPalette As CardVisualPalette
        Private ReadOnly _secondaryPalette As CardVisualPalette

#End Region

#Region "Properties - Public"

        Friend ReadOnly Property DefaultPalette As CardVisualPalette
            Get
                Return _defaultPalette
            End Get
        End Property

        Friend ReadOnly Property SecondaryPalette As CardVisualPalette
            Get
                Return _secondaryPalette
            End Get
        End Property

#End Region

    End Class

#End Region

#Region "Card Visual Palette"

    ''' <summary>
    ''' As a Structure, every assignment or property read yields a copy. The implicit parameterless
    ''' constructor also exists, so a palette can be created without going through the constructor
    ''' below.
    ''' </summary>
    Friend Structure CardVisualPalette
        Friend ReadOnly SurfaceTop As SKColor
        Friend ReadOnly SurfaceMid As SKColor
        Friend ReadOnly SurfaceBot As SKColor
        Friend ReadOnly Sheen As SKColor
        Friend ReadOnly InnerShade As SKColor
        Friend ReadOnly NoiseTint As SKColor
        Friend ReadOnly BorderOuter As SKColor
        Friend ReadOnly BorderInner As SKColor
        Friend ReadOnly ShadowBase As SKColor
        Friend ReadOnly ColdTint As SKColor
        Friend ReadOnly AccentTint As SKColor
        ''' <summary>
        ''' The three accent Singles are stored as given, with no check on their range or on their
        ''' order relative to each other.
        ''' </summary>
        Friend ReadOnly AccentTopT As Single
        Friend ReadOnly AccentMidT As Single
        Friend ReadOnly AccentBotT As Single

        Friend Sub New(ByVal surfaceTop As SKColor,
                       ByVal surfaceMid As SKColor,
                       ByVal surfaceBot As SKColor,
                       ByVal sheen As SKColor,
                       ByVal innerShade As SKColor,
                       ByVal noiseTint As SKColor,
                       ByVal borderOuter As SKColor,
                       ByVal borderInner As SKColor,
                       ByVal shadowBase As SKColor,
                       ByVal coldTint As SKColor,
                       ByVal accentTint As SKColor,
                       ByVal accentTopT As Single,
                       ByVal accentMidT As Single,
                       ByVal accentBotT As Single)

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

#End Region

End Namespace
