' A toast theme as two read-only groups, one for text and one for tones.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASToastTheme
        ReadOnly Property Text As DRAVOLIOToastTextTheme
        ReadOnly Property Tones As DRAVOLIOToastTonesTheme
    End Interface
End Namespace
