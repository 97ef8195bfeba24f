' Read-only event data carrying the bar rectangle and the clicked menu button's rectangle, both
' fixed at construction.
Imports System
Imports SkiaSharp

Namespace ZenleNor.Components
    Friend NotInheritable Class TopBarMenuButtonClickEventArgs
        Inherits EventArgs

        Friend Sub New(barRectPx As SKRect, buttonRectPx As SKRect)
            Me.BarRectPx = barRectPx
            Me.ButtonRectPx = buttonRectPx
        End Sub

        Friend ReadOnly Property BarRectPx As SKRect
        Friend ReadOnly Property ButtonRectPx As SKRect
    End Class
End Namespace
