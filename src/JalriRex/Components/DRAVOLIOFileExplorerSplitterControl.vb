' Hosts the draggable divider between the tree and list panes. It stores the pixel geometry from
' the layout and forwards hit tests, mouse events and painting to
' DRAVOLIOFileExplorerSplitterController, which owns hover and drag state and the tree width
' ratio. UpdateLayout must be called after each layout pass, because every event handler works
' from the stored rects. The control repaints whenever the controller reports a state change, and
' it never asks for keyboard focus.
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.General
Imports JalriRex.Theming

Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOFileExplorerSplitterControl
        Inherits ControlsBase


        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileExplorerSplitterControl))

        Private ReadOnly _controller As DRAVOLIOFileExplorerSplitterController
        ''' <summary>
        ''' These are pixel-space copies of the layout. Drags are measured against the usable rect,
        ''' and the drawn line spans its height.
        ''' </summary>
        Private _usableRectPx As SKRect = SKRect.Empty
        Private _splitterRectPx As SKRect = SKRect.Empty
        Private _splitterCenterXPx As Single = 0.0F


        Friend Sub New(controller As DRAVOLIOFileExplorerSplitterController)
            If controller Is Nothing Then Throw New ArgumentNullException(NameOf(controller))

            _controller = controller
            Name = "ExplorerSplitter"
        End Sub

        ''' <summary>
        ''' Logical bounds are the pixel rect divided by dpi, with an invalid dpi treated as 1.
        ''' Example: a splitter at 237 to 247 px at dpi 1.5 maps to about 158 to 164.67.
        ''' </summary>
        Friend Sub UpdateLayout(usableRectPx As SKRect, splitterRectPx As SKRect, splitterCenterXPx As Single, dpi As Single)
            _usableRectPx = usableRectPx
            _splitterRectPx = splitterRectPx
            _splitterCenterXPx = splitterCenterXPx

            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            BoundsLogical = New SKRect(
                splitterRectPx.Left / dpi,
                splitterRectPx.Top / dpi,
                splitterRectPx.Right / dpi,
                splitterRectPx.Bottom / dpi)
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Delegates to the controller, which widens the splitter rect by a horizontal slop. A
        ''' disabled control is never hit.
        ''' </summary>
        Protected Overrides Function HitTest(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            If Not Enabled Then Return False
            Return _controller.HitTest(_splitterRectPx, ptPx, If(ctx Is Nothing, 1.0F, ctx.Dpi))
        End Function

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            If ctx Is Nothing OrElse Not Enabled Then Return

            Dim changed As Boolean
            ' During a drag, moves update the width ratio against the usable rect. Otherwise they
            ' only update hover. A repaint is requested only when the controller reports a change.
            If _controller.IsDragging Then
                changed = _controller.UpdateDrag(_usableRectPx, PixelSnap.SafeDpi(ctx.Dpi), ptPx)
            Else
                changed = _controller.UpdateHover(_splitterRectPx, ptPx, PixelSnap.SafeDpi(ctx.Dpi))
            End If

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If ctx Is Nothing OrElse Not Enabled Then Return False
            ' Only this one button value starts or ends a drag. Any other button returns False, so
            ' the event is not consumed.
            If button <> 1048576 Then Return False

            If _controller.BeginDrag(_splitterRectPx, ptPx, PixelSnap.SafeDpi(ctx.Dpi)) Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If ctx Is Nothing OrElse Not Enabled Then Return False
            If button <> 1048576 Then Return False

            If _controller.EndDrag(_splitterRectPx, ptPx, PixelSnap.SafeDpi(ctx.Dpi)) Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            ' Leaving the control mid-drag keeps the drag going. Only a plain hover is cleared
            ' here.
            If Not _controller.IsDragging AndAlso _controller.IsHover Then
                _controller.ResetInteraction()
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
            ' Both cancellation and host focus loss drop hover and drag without touching the
            ' ratio, so the ratio keeps the last value set by UpdateDrag.
            _controller.CancelInteraction()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As ThemeContext)
            _controller.CancelInteraction()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' pixelBounds is not used. Drawing relies on the stored usable rect and splitter center,
        ''' so the line spans the full pane height rather than the control's bounds.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            _controller.Draw(canvas, ctx, PixelSnap.SafeDpi(ctx.Dpi), _usableRectPx, _splitterCenterXPx)
        End Sub

    End Class
End Namespace
