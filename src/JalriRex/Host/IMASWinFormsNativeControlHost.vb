' Contract for exposing hosted WinForms native controls and updating their layout from a theme
' context and a host surface.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic
Imports JalriRex.Theming

Namespace JalriRex.Host
Public Interface IMASWinFormsNativeControlHost
    ReadOnly Property NativeControls As IEnumerable(Of Control)

    Sub UpdateNativeControlLayout(ctx As ThemeContext, hostSurface As Control)
End Interface
End Namespace
