' A tab control theme in four read-only groups covering the strip, each item, navigation and text.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTabTheme
        ReadOnly Property Strip As DRAVOLIOTabStripTheme
        ReadOnly Property Item As DRAVOLIOTabItemTheme
        ReadOnly Property Nav As DRAVOLIOTabNavTheme
        ReadOnly Property Text As DRAVOLIOTabTextTheme
    End Interface
End Namespace
