' Button theme lookup: surface, text and interaction themes, each chosen by the same pair of
' button personality and intent.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IButtonTheme
    Function Surface(personality As JalriRex.Components.ButtonPersonality, intent As ButtonIntent) As ButtonSurfaceTheme
    Function Text(personality As JalriRex.Components.ButtonPersonality, intent As ButtonIntent) As ButtonTextTheme
    Function Interaction(personality As JalriRex.Components.ButtonPersonality, intent As ButtonIntent) As ButtonInteractionTheme
End Interface
End Namespace
