' Marker class for IMASArchitecturalComponent whose private constructor blocks creating instances
' from outside.
Option Strict On
Option Explicit On

Imports ZenleNor.Architecture

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOPanelShellContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class
End Namespace
