' Enumerates message box icon modes, numbered 0 to 3 with None as the default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Components

    Friend Enum MessageBoxCompanyIconMode
        None = 0
        ReserveSpace = 1
        ShowFallback = 2
        ShowImage = 3
    End Enum

End Namespace
