' Declares a sealed, member-less IMASArchitecturalComponent class that nothing outside it can
' instantiate.
Option Strict On
Option Explicit On

Namespace ZenleNor.Architecture

    Friend NotInheritable Class DRAVOLIOTooltipFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class

End Namespace
