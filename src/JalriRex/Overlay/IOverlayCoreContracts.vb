' Defines what a piece of overlay content must do to be mounted by a layer: lifecycle hooks,
' rendering into given bounds at a dpi, and pointer callbacks, plus the input policy it inherits.
' Separate small interfaces add optional abilities: precise hit testing, keyboard, text,
' outside-press handling and receiving the owning OverlayService.
Imports System.Windows.Forms
Imports JalriRex.Architecture
Imports SkiaSharp

Namespace JalriRex.Overlay

''' <summary>
''' DRAVOLIO Overlay Content Contract.
''' A content family implements OverlayContent and is mounted by an overlay layer.
''' </summary>
Friend Interface OverlayContent
    Inherits IOverlayInputPolicy, IMASArchitecturalComponent

    Sub OnOpen()

    Sub OnClose()

    Sub Render(canvas As SKCanvas, bounds As SKRect, dpi As Single)

    Sub MouseMove(pt As SKPoint)
    ''' <summary>
    ''' Only the press reports a Boolean back to the layer; move, release, wheel and leave return
    ''' nothing.
    ''' </summary>
    Function MouseDown(pt As SKPoint, button As MouseButtons) As Boolean
    Sub MouseUp(pt As SKPoint, button As MouseButtons)
    Sub MouseWheel(delta As Integer)
    Sub MouseLeave()

    Sub CancelInteraction()
End Interface

''' <summary>
''' The point is in pixels, matching the Px naming used elsewhere in the overlay contracts.
''' </summary>
Public Interface IOverlayPointerHitTest
    Function HitTest(pointPx As SKPoint) As Boolean
End Interface

Public Interface IOverlayKeyboardHandler
    Function KeyDown(keyCode As Keys) As Boolean
    Function KeyUp(keyCode As Keys) As Boolean
End Interface

Public Interface IOverlayOutsidePointerHandler
    Sub PointerDownOutside(ptPx As SKPoint, button As MouseButtons)
End Interface

Public Interface IOverlayTextInputHandler
    Function TextInput(text As String) As Boolean
End Interface

Friend Interface IOverlayOwnerAware
    Sub SetOverlayOwner(owner As OverlayService)
End Interface

End Namespace
