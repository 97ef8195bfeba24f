' Input theme split into surface, border, text and state parts, plus search, password and numeric
' variants.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IInputTheme
    ReadOnly Property Surface As InputSurfaceTheme
    ReadOnly Property Border As InputBorderTheme
    ReadOnly Property Text As InputTextTheme
    ReadOnly Property States As InputStateTheme
    ReadOnly Property Search As InputSearchTheme
    ReadOnly Property Password As InputPasswordTheme
    ReadOnly Property Numeric As InputNumericTheme
End Interface
End Namespace
