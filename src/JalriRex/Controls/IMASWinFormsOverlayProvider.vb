' Contract for exposing WinForms overlay controls and repositioning them from a theme context and
' a host control.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic
Imports JalriRex.Theming

Namespace JalriRex.Controls
Public Interface IMASWinFormsOverlayProvider
    ReadOnly Property OverlayControls As IEnumerable(Of Control)

    Sub UpdateOverlayLayout(ctx As ThemeContext, sk As Control)
End Interface
End Namespace
