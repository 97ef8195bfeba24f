' Carries the top bar and menu button rectangles, in pixels, as they were at the click, to
' MenuButtonClicked handlers.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp

Namespace JalriRex.Components
    Friend NotInheritable Class TopBarMenuButtonClickEventArgs
        Inherits EventArgs

        Public ReadOnly Property BarRectPx As SKRect
        Public ReadOnly Property ButtonRectPx As SKRect

        Public Sub New(barRectPx As SKRect, buttonRectPx As SKRect)
            _BarRectPx = barRectPx
            _ButtonRectPx = buttonRectPx
        End Sub
    End Class
End Namespace
