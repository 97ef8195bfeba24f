' Intent of a glyph button, Neutral being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Friend Enum GlyphButtonIntent
    Neutral
    Danger
    Toolbar
End Enum
End Namespace
