' A tooltip theme as two read-only groups for surface and text, each its own theme object.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTooltipTheme
        ReadOnly Property Surface As DRAVOLIOTooltipSurfaceTheme
        ReadOnly Property Text As DRAVOLIOTooltipTextTheme
    End Interface
End Namespace
