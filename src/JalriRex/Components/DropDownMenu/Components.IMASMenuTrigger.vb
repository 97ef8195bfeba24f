' Contract for a control that shows and closes a drop-down menu anchored to a pixel rectangle,
' with builder and command callbacks.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Components.DropDownMenu
Public Interface IMASMenuTrigger
    Property MenuBuilder As Action(Of DropDownMenuBuilder)
    Property CommandHandler As Action(Of String)

    Sub ShowMenu()
    Sub CloseMenu()
    Function GetMenuAnchorRectPx() As SKRect
End Interface
End Namespace
