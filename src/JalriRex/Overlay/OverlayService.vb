' Describes the overlay service that owns every overlay slot, draws them and routes input to them.
' It has one interactive slot for Popup or Blocking content and one child popup slot, each shown,
' resized and closed in place. Adorners and passive overlays live in keyed collections, so several
' of each can coexist and are addressed by their key. Callers forward host pointer, wheel,
' keyboard, text and focus-loss events here, and the Boolean results report whether an overlay
' took the event. The Has properties let the host query what is currently up.
Imports SkiaSharp

Namespace JalriRex.Overlay
''' <summary>
''' DRAVOLIO Overlay System service contract: overlay lifecycle, input routing and
''' rendering order.
''' </summary>
Friend Interface OverlayService
    ReadOnly Property HasAnyOverlayVisual As Boolean
    ReadOnly Property HasInteractiveOverlay As Boolean
    ReadOnly Property HasBlockingOverlay As Boolean
    ReadOnly Property HasChildPopupOverlay As Boolean

    Function HasPassiveOverlayAt(pt As SKPoint) As Boolean

    ''' <summary>
    ''' Omitting transition passes Nothing, leaving the implementation to choose the animation.
    ''' </summary>
    Sub ShowInteractiveOverlay(content As OverlayContent, bounds As SKRect, Optional transition As OverlayTransitionOptions = Nothing)
    Sub CloseInteractiveOverlay()
    Sub SetInteractiveOverlayBounds(bounds As SKRect)
    ''' <summary>
    ''' Plays the opening animation again for the overlay already in the interactive slot, rather
    ''' than mounting new content.
    ''' </summary>
    Sub ReplayInteractiveOverlayOpenTransition(Optional transition As OverlayTransitionOptions = Nothing)

    Sub ShowChildPopupOverlay(content As OverlayContent, bounds As SKRect, Optional transition As OverlayTransitionOptions = Nothing)
    Sub CloseChildPopupOverlay()
    Sub SetChildPopupOverlayBounds(bounds As SKRect)

    ''' <summary>
    ''' The key names the entry, so later bound changes and closing use the same string; the
    ''' constitution requires a key that is not blank.
    ''' </summary>
    Sub ShowAdorner(key As String, content As OverlayContent, bounds As SKRect)
    Sub SetAdornerBounds(key As String, bounds As SKRect)
    Sub CloseAdorner(key As String)
    Sub CloseAllAdorners()

    Sub ShowPassiveOverlay(key As String, content As OverlayContent, bounds As SKRect)
    Sub SetPassiveOverlayBounds(key As String, bounds As SKRect)
    Sub ClosePassiveOverlay(key As String)
    Sub CloseAllPassiveOverlays()

    ''' <summary>
    ''' Passive overlays receive pointer events through these separate routes instead of through
    ''' MouseMove, MouseDown and MouseUp below.
    ''' </summary>
    Function RoutePassivePointerMove(pt As SKPoint) As Boolean
    Function RoutePassivePointerDown(pt As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean
    Sub RoutePassivePointerUp(pt As SKPoint, button As System.Windows.Forms.MouseButtons)

    Sub Render(canvas As SKCanvas, dpi As Single)

    Sub MouseMove(ptPx As SKPoint)
    Function MouseDown(ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean
    Sub MouseUp(ptPx As SKPoint, button As System.Windows.Forms.MouseButtons)
    Sub MouseWheel(delta As Integer)
    Sub MouseLeave()

    ''' <summary>
    ''' Reports through its Boolean whether a press landing outside the overlays was handled, which
    ''' fits the outside-pointer flags in the input policy.
    ''' </summary>
    Function PointerDownOutside(ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean

    Function KeyDown(keyCode As System.Windows.Forms.Keys) As Boolean
    Function KeyUp(keyCode As System.Windows.Forms.Keys) As Boolean
    Function TextInput(text As String) As Boolean

    Sub HostLostFocus()
    Sub Invalidate()
End Interface

End Namespace
