' Enumerates where a glyph button's icon comes from and, for built-in or project-drawn sources,
' which glyph is drawn.
Namespace JalriRex.Rendering

Public Enum GlyphButtonIconSource
    None = 0
    Builtin = 1
    ProjectGlyph = 2
    ProjectDrawn = 3
End Enum

Public Enum BuiltinGlyphKind
    None = 0
    Close
    ChevronLeft
    ChevronRight
    MoreHorizontal
    Plus
    Minus
    Minimize
    Maximize
    Restore
End Enum

Public Enum ProjectDrawnGlyphKind
    None = 0
    Up
    Refresh
End Enum

End Namespace
