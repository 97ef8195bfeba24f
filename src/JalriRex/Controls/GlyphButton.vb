' Draws an icon-only button and turns primary mouse presses into a Click event. The intent, icon
' kind, icon style and enabled setters repaint only when the value actually changes. Render
' records the pixel bounds it last drew into, and HitTest uses those bounds, falling back to
' layout bounds before the first usable paint. The mouse handlers keep local hover and pressed
' flags, and a Click is raised only when a press that began inside ends inside while the button is
' enabled. Leave, cancel and host focus loss reset both flags so the button does not stay drawn as
' pressed.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Icons
Imports JalriRex.Rendering
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics

Namespace JalriRex.Controls

    ''' <summary>
    ''' GlyphButton\GlyphButton.vb
    ''' Visual-only glyph button control.
    ''' Keeps hover/pressed state local and raises Click on mouse-up inside.
    ''' </summary>
    Friend NotInheritable Class GlyphButton
        Inherits ControlsBase

        ''' <summary>
        ''' Shared initializers run once for the type, so a failed resolution surfaces when the
        ''' class is first used, not per instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(GlyphButton))

        Private ReadOnly _renderer As New GlyphButtonRenderer()

        Private _intent As GlyphButtonIntent = GlyphButtonIntent.Neutral
        Private _iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.None
        Private _iconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline

        Private _isHovered As Boolean
        Private _isPressed As Boolean
        Private _isEnabledEx As Boolean = True
        ''' <summary>
        ''' Stays empty until the first Render with a usable size; HitTest treats a width or height
        ''' of 1 pixel or less as unknown.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect = SKRect.Empty

        Public Event Click As EventHandler

        Public Sub New()
        End Sub

        Public Property Intent As GlyphButtonIntent
            Get
                Return _intent
            End Get
            Set(value As GlyphButtonIntent)
                If _intent = value Then Return
                _intent = value
                InvalidateVisual()
            End Set
        End Property

        Public Property IconKind As DRAVOLIOIconKind
            Get
                Return _iconKind
            End Get
            Set(value As DRAVOLIOIconKind)
                If _iconKind = value Then Return
                _iconKind = value
                InvalidateVisual()
            End Set
        End Property

        Public Property IconStyle As DRAVOLIOIconStyle
            Get
                Return _iconStyle
            End Get
            Set(value As DRAVOLIOIconStyle)
                If _iconStyle = value Then Return
                _iconStyle = value
                InvalidateVisual()
            End Set
        End Property

        Public Property EnabledEx As Boolean
            Get
                Return _isEnabledEx
            End Get
            Set(value As Boolean)
                If _isEnabledEx = value Then Return
                _isEnabledEx = value
                ' Disabling drops hover and pressed so that re-enabling before the mouse is
                ' released cannot let OnMouseUp raise Click for a press made earlier.
                If Not _isEnabledEx Then
                    ClearInteractionState()
                End If
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property IsHoveredEx As Boolean
            Get
                Return _isHovered
            End Get
        End Property

        Public ReadOnly Property IsPressedEx As Boolean
            Get
                Return _isPressed
            End Get
        End Property

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Sizes this small draw nothing and also leave _lastRenderBoundsPx unchanged.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' Stored before drawing so HitTest tests exactly the area that was last painted.
            _lastRenderBoundsPx = pixelBounds
            Dim visualState = ResolveVisualState()
            _renderer.Draw(canvas, ctx, pixelBounds, visualState, 1.0F,
                           _intent, _iconKind, _iconStyle)
        End Sub

        Protected Overrides Function HitTest(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            If Not _isEnabledEx Then Return False

            Dim bounds = _lastRenderBoundsPx
            ' Before any usable paint, fall back to the bounds derived from the theme context.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                bounds = GetPixelBounds(ctx)
            End If
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return False

            Return bounds.Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            MyBase.OnMouseMove(ctx, ptPx)
            If Not _isEnabledEx Then Return

            Dim hovered = HitTest(ctx, ptPx)
            ' Hover is recomputed on every move, but a repaint happens only when it changes.
            If hovered = _isHovered Then Return

            _isHovered = hovered
            ' Dragging outside cancels the press, so a press dragged out and released back inside
            ' raises no Click.
            If Not _isHovered Then _isPressed = False
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If Not _isEnabledEx Then Return False
            If Not IsPrimaryButton(button) Then Return False
            If Not HitTest(ctx, ptPx) Then Return False

            RequestFocus()
            ' Hover is set too, so the pressed look is right even when no move event came before
            ' the press; returning True marks the press as handled.
            _isPressed = True
            _isHovered = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If Not IsPrimaryButton(button) Then Return False

            ' Captured before the reset below, because the click decision needs the state from
            ' before the release. Example: press inside, then release inside while enabled gives
            ' Click and True.
            Dim slotWasPressed = _isPressed
            Dim hoveredAtRelease = _isEnabledEx AndAlso HitTest(ctx, ptPx)

            _isPressed = False
            _isHovered = hoveredAtRelease
            InvalidateVisual()

            If _isEnabledEx AndAlso slotWasPressed AndAlso hoveredAtRelease Then
                RaiseEvent Click(Me, EventArgs.Empty)
                Return True
            End If

            ' A release that ends a press without clicking, such as one made outside the bounds,
            ' is still reported as handled. A release with no earlier press is not.
            Return slotWasPressed
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            MyBase.OnMouseLeave(ctx)
            ' The early return skips a repaint when nothing is highlighted. Cancel and host focus
            ' loss follow the same pattern.
            If Not _isHovered AndAlso Not _isPressed Then Return
            ClearInteractionState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
            MyBase.OnMouseCancel(ctx)
            If Not _isHovered AndAlso Not _isPressed Then Return
            ClearInteractionState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As ThemeContext)
            MyBase.OnHostLostFocus(ctx)
            If Not _isHovered AndAlso Not _isPressed Then Return
            ClearInteractionState()
            InvalidateVisual()
        End Sub

        Private Function ResolveVisualState() As GlyphButtonVisualState
            ' The check order sets priority: disabled wins over pressed, and pressed wins over
            ' hover.
            If Not _isEnabledEx Then Return GlyphButtonVisualState.Disabled
            If _isPressed Then Return GlyphButtonVisualState.Pressed
            If _isHovered Then Return GlyphButtonVisualState.Hover
            Return GlyphButtonVisualState.Normal
        End Function

        Private Sub ClearInteractionState()
            _isHovered = False
            _isPressed = False
        End Sub

        Private Shared Function IsPrimaryButton(button As Integer) As Boolean
            ' Only these two button codes count as primary. The down and up handlers ignore every
            ' other value.
            Return button = 0 OrElse button = &H100000
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Errors from disposing the renderer go to the silencer instead of propagating, so
                ' MyBase.Dispose below still runs.
                Try : _renderer.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Buttons\GlyphButton\GlyphButton.vb", 270) : End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
