' Splits a panel shell's theme into eight read-only sub-themes, from text to effects. A consumer
' reads each concern through its own property and theme object instead of from one flat palette,
' so a change to one group leaves the other seven untouched.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASPanelShellTheme
        ReadOnly Property Text As DRAVOLIOPanelShellTextTheme
        ReadOnly Property Surface As DRAVOLIOPanelShellSurfaceTheme
        ReadOnly Property Header As DRAVOLIOPanelShellHeaderTheme
        ReadOnly Property Chrome As DRAVOLIOPanelShellChromeTheme
        ReadOnly Property Border As DRAVOLIOPanelShellBorderTheme
        ReadOnly Property Shadow As DRAVOLIOPanelShellShadowTheme
        ReadOnly Property Divider As DRAVOLIOPanelShellDividerTheme
        ReadOnly Property Effects As DRAVOLIOPanelShellEffectsTheme
    End Interface
End Namespace
