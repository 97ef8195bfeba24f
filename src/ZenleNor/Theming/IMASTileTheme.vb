' A tile theme in three read-only groups for surface, text and icon, each a separate theme object.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTileTheme
        ReadOnly Property Surface As DRAVOLIOTileSurfaceTheme
        ReadOnly Property Text As DRAVOLIOTileTextTheme
        ReadOnly Property Icon As DRAVOLIOTileIconTheme
    End Interface
End Namespace
