' Colors for one background palette: base, cold tint, wash and vignette base. IBackgroundTheme
' exposes two of these, Default and Secondary.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Theming
Public Interface IBackgroundPaletteTheme
    ReadOnly Property BaseBg As SKColor
    ReadOnly Property ColdTint As SKColor
    ReadOnly Property WashBase As SKColor
    ReadOnly Property VignetteBase As SKColor
End Interface
End Namespace
