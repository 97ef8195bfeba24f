' Groups the visual states of an interactive element behind IMelneZaTheme: four ordinary states,
' four danger-variant states and a disabled fill. Each state is a MelneZaThemeState pairing a fill
' layer with a ring layer, while the disabled case is a single layer with no ring. The constructor
' stores the nine values without checks of its own, relying on MelneZaThemeLayer to reject an
' enabled layer whose color has alpha 0.
Namespace ZenleNor.Theming
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class InteractionTheme
    Implements IMelneZaTheme

    Private ReadOnly _hover As MelneZaThemeState
    Private ReadOnly _pressed As MelneZaThemeState
    Private ReadOnly _selected As MelneZaThemeState
    Private ReadOnly _focused As MelneZaThemeState
    Private ReadOnly _dangerHover As MelneZaThemeState
    Private ReadOnly _dangerPressed As MelneZaThemeState
    Private ReadOnly _dangerSelected As MelneZaThemeState
    Private ReadOnly _dangerFocused As MelneZaThemeState
    Private ReadOnly _disabledFill As MelneZaThemeLayer

    Friend Sub New(hover As MelneZaThemeState, pressed As MelneZaThemeState, selected As MelneZaThemeState, focused As MelneZaThemeState, dangerHover As MelneZaThemeState, dangerPressed As MelneZaThemeState, dangerSelected As MelneZaThemeState, dangerFocused As MelneZaThemeState, disabledFill As MelneZaThemeLayer)
        ' No validation here: these are structures, so a state left at its default value arrives
        ' with both layers disabled, and states built through MelneZaThemeLayer constructors have
        ' already passed that type's alpha check.
        _hover = hover
        _pressed = pressed
        _selected = selected
        _focused = focused
        ' Danger states are held separately from the ordinary ones; nothing here derives one set
        ' from the other, so each must be supplied.
        _dangerHover = dangerHover
        _dangerPressed = dangerPressed
        _dangerSelected = dangerSelected
        _dangerFocused = dangerFocused
        ' A lone layer rather than a state, so the disabled case has no ring entry.
        _disabledFill = disabledFill
    End Sub

    Public ReadOnly Property Hover As MelneZaThemeState Implements IMelneZaTheme.Hover
        Get
            Return _hover
        End Get
    End Property

    Public ReadOnly Property Pressed As MelneZaThemeState Implements IMelneZaTheme.Pressed
        Get
            Return _pressed
        End Get
    End Property

    Public ReadOnly Property Selected As MelneZaThemeState Implements IMelneZaTheme.Selected
        Get
            Return _selected
        End Get
    End Property

    Public ReadOnly Property Focused As MelneZaThemeState Implements IMelneZaTheme.Focused
        Get
            Return _focused
        End Get
    End Property

    Public ReadOnly Property DangerHover As MelneZaThemeState Implements IMelneZaTheme.DangerHover
        Get
            Return _dangerHover
        End Get
    End Property

    Public ReadOnly Property DangerPressed As MelneZaThemeState Implements IMelneZaTheme.DangerPressed
        Get
            Return _dangerPressed
        End Get
    End Property

    Public ReadOnly Property DangerSelected As MelneZaThemeState Implements IMelneZaTheme.DangerSelected
        Get
            Return _dangerSelected
        End Get
    End Property

    Public ReadOnly Property DangerFocused As MelneZaThemeState Implements IMelneZaTheme.DangerFocused
        Get
            Return _dangerFocused
        End Get
    End Property

    Public ReadOnly Property DisabledFill As MelneZaThemeLayer Implements IMelneZaTheme.DisabledFill
        Get
            Return _disabledFill
        End Get
    End Property
End Class
End Namespace
