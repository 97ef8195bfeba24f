' Window commands a top bar can issue; None = 0 means no command.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Components
Public Enum TopBarWindowCommand
    None = 0
    Minimize = 1
    ToggleMaximizeRestore = 2
    CloseWindow = 3
End Enum
End Namespace
