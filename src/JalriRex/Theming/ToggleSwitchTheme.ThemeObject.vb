' Holds the color rules for a toggle switch. ToggleSwitchTrackTheme carries track colors for the
' off, on and disabled states, and ToggleSwitchThemeRecipe bundles a track with thumb and text
' themes. These are classes rather than the structure groups used by other themes, so the recipe
' shares references instead of copying values, and it rejects any missing part at construction.
' Each track color is set once in the constructor and only read afterwards.
Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace JalriRex.Theming

    ' ============================================================
    ' THEME RECIPE OBJECTS
    ' Recipe = visual color rules for the toggle switch child theme.
    '
    ' TRACK:
    '   - Owns off/on ramps, borders, and disabled variants.
    ' ============================================================

    Public NotInheritable Class ToggleSwitchTrackTheme

        ''' <summary>
        ''' Three colors per state, each kept in its own read-only field that only the constructor
        ''' sets.
        ''' </summary>
        Private ReadOnly _OffTop As SKColor
        Private ReadOnly _OffBottom As SKColor
        Private ReadOnly _OffBorder As SKColor

        Private ReadOnly _OnTop As SKColor
        Private ReadOnly _OnBottom As SKColor
        Private ReadOnly _OnBorder As SKColor

        Private ReadOnly _DisabledTop As SKColor
        Private ReadOnly _DisabledBottom As SKColor
        Private ReadOnly _DisabledBorder As SKColor

        ''' <summary>
        ''' Parameters run off, on, then disabled, each as top, bottom and border. All have the same
        ''' type, so a swapped pair still type-checks and only shows up as wrong colors.
        ''' </summary>
        Public Sub New(
            offTop As SKColor,
            offBottom As SKColor,
            offBorder As SKColor,
            onTop As SKColor,
            onBottom As SKColor,
            onBorder As SKColor,
            disabledTop As SKColor,
            disabledBottom As SKColor,
            disabledBorder As SKColor)

            _OffTop = offTop
            _OffBottom = offBottom
            _OffBorder = offBorder

            _OnTop = onTop
            _OnBottom = onBottom
            _OnBorder = onBorder

            _DisabledTop = disabledTop
            _DisabledBottom = disabledBottom
            _DisabledBorder = disabledBorder
        End Sub

        ''' <summary>
        ''' Each getter returns its backing field unchanged. No property has a setter, so an
        ''' instance cannot change after construction.
        ''' </summary>
        Public ReadOnly Property OffTop As SKColor
            Get
                Return _OffTop
            End Get
        End Property

        Public ReadOnly Property OffBottom As SKColor
            Get
                Return _OffBottom
            End Get
        End Property

        Public ReadOnly Property OffBorder As SKColor
            Get
                Return _OffBorder
            End Get
        End Property

        Public ReadOnly Property OnTop As SKColor
            Get
                Return _OnTop
            End Get
        End Property

        Public ReadOnly Property OnBottom As SKColor
            Get
                Return _OnBottom
            End Get
        End Property

        Public ReadOnly Property OnBorder As SKColor
            Get
                Return _OnBorder
            End Get
        End Property

        Public ReadOnly Property DisabledTop As SKColor
            Get
                Return _DisabledTop
            End Get
        End Property

        Public ReadOnly Property DisabledBottom As SKColor
            Get
                Return _DisabledBottom
            End Get
        End Property

        Public ReadOnly Property DisabledBorder As SKColor
            Get
                Return _DisabledBorder
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Friend, so only this assembly can assemble a toggle switch recipe.
    ''' </summary>
    Friend NotInheritable Class ToggleSwitchThemeRecipe

        Private ReadOnly _Track As ToggleSwitchTrackTheme
        Private ReadOnly _Thumb As ToggleSwitchThumbTheme
        Private ReadOnly _Text As ToggleSwitchTextTheme

        Public Sub New(
            track As ToggleSwitchTrackTheme,
            thumb As ToggleSwitchThumbTheme,
            text As ToggleSwitchTextTheme)

            ' Is Nothing works only on reference types, so all three parts are objects. They are
            ' checked in parameter order, so when several are missing the exception names track
            ' first, then thumb, then text.
            If track Is Nothing Then Throw New ArgumentNullException(NameOf(track))
            If thumb Is Nothing Then Throw New ArgumentNullException(NameOf(thumb))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))

            ' The recipe stores the same references it was given, not copies, so it shares those
            ' objects with the caller. The track object is read-only, so sharing it cannot alter
            ' its colors.
            _Track = track
            _Thumb = thumb
            _Text = text

        End Sub

        Public ReadOnly Property Track As ToggleSwitchTrackTheme
            Get
                Return _Track
            End Get
        End Property

        Public ReadOnly Property Thumb As ToggleSwitchThumbTheme
            Get
                Return _Thumb
            End Get
        End Property

        Public ReadOnly Property Text As ToggleSwitchTextTheme
            Get
                Return _Text
            End Get
        End Property

    End Class

End Namespace
