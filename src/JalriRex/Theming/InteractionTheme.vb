' Groups the interaction visuals for IInteractionTheme: four ordinary states and four danger
' states, each a MelneZaThemeState that pairs a fill layer with a ring layer, plus one
' InteractionThemeLayer for the disabled fill. The public constructor takes the nine values in
' that order and stores them without checks. Every argument is a structure, so none can be
' Nothing, and each layer was already checked when its InteractionThemeLayer was built. The
' properties return copies of the stored structures, so callers cannot change the theme through
' them.
Option Strict On

Namespace JalriRex.Theming
    Public NotInheritable Class InteractionTheme
        Implements IInteractionTheme

        Private ReadOnly _hover As MelneZaThemeState
        Private ReadOnly _pressed As MelneZaThemeState
        Private ReadOnly _selected As MelneZaThemeState
        Private ReadOnly _focused As MelneZaThemeState
        ''' <summary>
        ''' The danger fields mirror the four ordinary states one for one and are filled from
        ''' separate arguments, so one set may differ freely from the other.
        ''' </summary>
        Private ReadOnly _dangerHover As MelneZaThemeState
        Private ReadOnly _dangerPressed As MelneZaThemeState
        Private ReadOnly _dangerSelected As MelneZaThemeState
        Private ReadOnly _dangerFocused As MelneZaThemeState
        ''' <summary>
        ''' The disabled state has only a fill layer, whereas every other state carries both a fill
        ''' and a ring.
        ''' </summary>
        Private ReadOnly _disabledFill As InteractionThemeLayer

        ''' <summary>
        ''' Hover, pressed, selected and focused come before their danger counterparts. Since all
        ''' eight state arguments share one type, a swapped pair compiles without any warning.
        ''' </summary>
        Public Sub New(hover As MelneZaThemeState,
                       pressed As MelneZaThemeState,
                       selected As MelneZaThemeState,
                       focused As MelneZaThemeState,
                       dangerHover As MelneZaThemeState,
                       dangerPressed As MelneZaThemeState,
                       dangerSelected As MelneZaThemeState,
                       dangerFocused As MelneZaThemeState,
                       disabledFill As InteractionThemeLayer)
            _hover = hover
            _pressed = pressed
            _selected = selected
            _focused = focused
            _dangerHover = dangerHover
            _dangerPressed = dangerPressed
            _dangerSelected = dangerSelected
            _dangerFocused = dangerFocused
            _disabledFill = disabledFill
        End Sub

        Public ReadOnly Property Hover As MelneZaThemeState Implements IInteractionTheme.Hover
            Get
                Return _hover
            End Get
        End Property

        Public ReadOnly Property Pressed As MelneZaThemeState Implements IInteractionTheme.Pressed
            Get
                Return _pressed
            End Get
        End Property

        Public ReadOnly Property Selected As MelneZaThemeState Implements IInteractionTheme.Selected
            Get
                Return _selected
            End Get
        End Property

        Public ReadOnly Property Focused As MelneZaThemeState Implements IInteractionTheme.Focused
            Get
                Return _focused
            End Get
        End Property

        Public ReadOnly Property DangerHover As MelneZaThemeState Implements IInteractionTheme.DangerHover
            Get
                Return _dangerHover
            End Get
        End Property

        Public ReadOnly Property DangerPressed As MelneZaThemeState Implements IInteractionTheme.DangerPressed
            Get
                Return _dangerPressed
            End Get
        End Property

        Public ReadOnly Property DangerSelected As MelneZaThemeState Implements IInteractionTheme.DangerSelected
            Get
                Return _dangerSelected
            End Get
        End Property

        Public ReadOnly Property DangerFocused As MelneZaThemeState Implements IInteractionTheme.DangerFocused
            Get
                Return _dangerFocused
            End Get
        End Property

        Public ReadOnly Property DisabledFill As InteractionThemeLayer Implements IInteractionTheme.DisabledFill
            Get
                Return _disabledFill
            End Get
        End Property
    End Class
End Namespace
