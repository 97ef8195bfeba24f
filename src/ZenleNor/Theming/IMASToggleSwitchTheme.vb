' A toggle switch theme in three read-only groups for the track, the thumb and the text.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASToggleSwitchTheme
        ReadOnly Property Track As DRAVOLIOToggleSwitchTrackTheme
        ReadOnly Property Thumb As DRAVOLIOToggleSwitchThumbTheme
        ReadOnly Property Text As DRAVOLIOToggleSwitchTextTheme
    End Interface
End Namespace
