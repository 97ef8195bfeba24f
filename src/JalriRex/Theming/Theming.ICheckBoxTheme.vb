' Checkbox theme split into separate text and selection theme parts.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface ICheckBoxTheme
    ReadOnly Property Text As CheckBoxTextTheme
    ReadOnly Property Selection As CheckBoxSelectionTheme
End Interface
End Namespace
