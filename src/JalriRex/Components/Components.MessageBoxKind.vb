' Enumerates message box kinds with explicit values 0 to 7, None being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Components

    Friend Enum MessageBoxKind
        None = 0
        Information = 1
        Success = 2
        Warning = 3
        [Error] = 4
        Question = 5
        Security = 6
        Delete = 7
    End Enum

End Namespace
