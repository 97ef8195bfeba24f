' Panel shell theme split into eight parts: text, surface, header, chrome, border, shadow, divider
' and overlay.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IPanelShellTheme
    ReadOnly Property Text As PanelShellTextTheme
    ReadOnly Property Surface As PanelShellSurfaceTheme
    ReadOnly Property Header As PanelShellHeaderTheme
    ReadOnly Property Chrome As PanelShellChromeTheme
    ReadOnly Property Border As PanelShellBorderTheme
    ReadOnly Property Shadow As PanelShellShadowTheme
    ReadOnly Property Divider As PanelShellDividerTheme
    ReadOnly Property Overlay As PanelShellOverlayTheme
End Interface
End Namespace
