' Visual states a glyph button can draw, Normal being the default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Friend Enum GlyphButtonVisualState
    Normal
    Hover
    Pressed
    Disabled
End Enum
End Namespace
