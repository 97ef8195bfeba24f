' Radio button theme split into text and selection parts, like the checkbox theme.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IRadioButtonTheme
    ReadOnly Property Text As RadioButtonTextTheme
    ReadOnly Property Selection As RadioButtonSelectionTheme
End Interface
End Namespace
