' Button intents, Default being the zero value.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Enum ButtonIntent
    [Default]
    Primary
    Subtle
    Danger
End Enum
End Namespace
