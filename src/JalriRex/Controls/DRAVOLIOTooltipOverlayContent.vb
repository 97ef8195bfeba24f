' Adapts a tooltip control to the overlay content contract so the overlay service can draw it as
' an adorner. Painting is delegated to the tooltip's RenderAsOverlay. OnClose reports back through
' NotifyAdornerClosed whenever the service closes this content. Every pointer callback is empty,
' MouseDown returns False, and the input policy declares no pointer, keyboard, capture or
' outside-pointer handling, so the content is display only and never consumes input meant for
' controls beneath it.
Namespace JalriRex.Controls

    '''<summary>
    ''' Internal adorner bridge that lets DRAVOLIOTooltip render itself as an Overlay adorner.
    '''</summary>
    ''' <remarks>
    ''' This type allows reusing the tooltip rendering and bubble/arrow geometry logic
    ''' while letting OverlayService own z-order, painting order, and teardown.
    ''' </remarks>
    <DoNotMap("Internal adorner container. Instantiated by DRAVOLIOToolTip itself.")>
    Friend NotInheritable Class DRAVOLIOTooltipOverlayContent
        Implements JalriRex.Overlay.OverlayContent, JalriRex.Overlay.IOverlayInputPolicy

        Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract =
            Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTooltipOverlayContent))
        ''' <summary>
        ''' The tooltip that supplies both the painting and the closure notification. The
        ''' constructor rejects Nothing, so the calls below never need a null check.
        ''' </summary>
        Private ReadOnly _owner As DRAVOLIOTooltip

        Public Sub New(owner As DRAVOLIOTooltip)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
        End Sub

        Public Sub OnOpen() Implements JalriRex.Overlay.OverlayContent.OnOpen
            ' Adorner content does not need HWND-backed processMessages.
        End Sub

        Public Sub OnClose() Implements JalriRex.Overlay.OverlayContent.OnClose
            ' Runs whenever the service tears this content down, not only after the host's own
            ' Close call, so the tooltip learns of every closure.
            _owner.NotifyAdornerClosed()
        End Sub

        Public Sub Render(canvas As SkiaSharp.SKCanvas,
                          bounds As SkiaSharp.SKRect,
                          dpi As Single) Implements JalriRex.Overlay.OverlayContent.Render
            ' The argument order differs from this method's own signature: the tooltip takes dpi
            ' before bounds.
            _owner.RenderAsOverlay(canvas, dpi, bounds)
        End Sub

        Public Sub MouseMove(pt As SkiaSharp.SKPoint) Implements JalriRex.Overlay.OverlayContent.MouseMove
        End Sub

        Public Function MouseDown(pt As SkiaSharp.SKPoint,
                           button As System.Windows.Forms.MouseButtons) As Boolean Implements JalriRex.Overlay.OverlayContent.MouseDown
            ' Returning False reports every press as unhandled.
            Return False
        End Function

        Public Sub MouseUp(pt As SkiaSharp.SKPoint,
                         button As System.Windows.Forms.MouseButtons) Implements JalriRex.Overlay.OverlayContent.MouseUp
        End Sub

        Public Sub MouseWheel(delta As Integer) Implements JalriRex.Overlay.OverlayContent.MouseWheel
        End Sub

        Public Sub MouseLeave() Implements JalriRex.Overlay.OverlayContent.MouseLeave
        End Sub

        Public Sub CancelInteraction() Implements JalriRex.Overlay.OverlayContent.CancelInteraction
        End Sub

        Public ReadOnly Property Kind As JalriRex.Overlay.OverlayKind Implements JalriRex.Overlay.IOverlayInputPolicy.Kind
            Get
                ' Adorner kind. DRAVOLIOTooltipAdornerHost registers this content through
                ' ShowAdorner under its own key.
                Return JalriRex.Overlay.OverlayKind.Adorner
            End Get
        End Property

        Public ReadOnly Property BlocksInputBehind As Boolean Implements JalriRex.Overlay.IOverlayInputPolicy.BlocksInputBehind
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements JalriRex.Overlay.IOverlayInputPolicy.AcceptsPointerInput
            Get
                ' Pointer input is refused, so pointer events over the tooltip are not meant for
                ' this content.
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements JalriRex.Overlay.IOverlayInputPolicy.AcceptsKeyboardInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements JalriRex.Overlay.IOverlayInputPolicy.CloseOnOutsidePointer
            Get
                ' The adorner is not closed by outside pointer presses.
                Return False
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements JalriRex.Overlay.IOverlayInputPolicy.SwallowOutsidePointer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property WantsPointerCaptureOutside As Boolean Implements JalriRex.Overlay.IOverlayInputPolicy.WantsPointerCaptureOutside
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property RequiresPreciseHitTest As Boolean Implements JalriRex.Overlay.IOverlayInputPolicy.RequiresPreciseHitTest
            Get
                ' No precise hit test is requested because this content accepts no pointer input
                ' to route.
                Return False
            End Get
        End Property

    End Class

End Namespace
