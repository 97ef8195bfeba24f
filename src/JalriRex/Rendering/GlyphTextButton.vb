' Enumerates a glyph button's interaction states and the intent that colors it: neutral, danger or
' toolbar.
Namespace JalriRex.Rendering

Public Enum GlyphButtonVisualState
    Normal
    Hover
    Pressed
    Disabled
End Enum

Public Enum GlyphButtonIntent
    Neutral
    Danger
    Toolbar
End Enum

End Namespace
