' Interaction theme states hover, pressed, selected and focused, each in a normal and a danger
' set, plus a disabled fill layer.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Friend Interface IInteractionTheme
    ReadOnly Property Hover As MelneZaThemeState
    ReadOnly Property Pressed As MelneZaThemeState
    ReadOnly Property Selected As MelneZaThemeState
    ReadOnly Property Focused As MelneZaThemeState

    ''' <summary>
    ''' The danger states mirror the four normal states one for one.
    ''' </summary>
    ReadOnly Property DangerHover As MelneZaThemeState
    ReadOnly Property DangerPressed As MelneZaThemeState
    ReadOnly Property DangerSelected As MelneZaThemeState
    ReadOnly Property DangerFocused As MelneZaThemeState

    ''' <summary>
    ''' DisabledFill is an InteractionThemeLayer, not a MelneZaThemeState.
    ''' </summary>
    ReadOnly Property DisabledFill As InteractionThemeLayer
End Interface
End Namespace
