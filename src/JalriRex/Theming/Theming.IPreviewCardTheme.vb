' Preview card theme split into shell, viewport, toolbar and text parts.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface IPreviewCardTheme
    ReadOnly Property Shell As PreviewCardShellTheme
    ReadOnly Property Viewport As PreviewCardViewportTheme
    ReadOnly Property Toolbar As PreviewCardToolbarTheme
    ReadOnly Property Text As PreviewCardTextTheme
End Interface
End Namespace
