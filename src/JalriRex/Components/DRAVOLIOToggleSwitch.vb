' On/off switch control drawn with SkiaSharp. It keeps its own checked, hover, pressed and focus
' flags and updates them from mouse, keyboard, focus, enabled and detach callbacks, requesting a
' redraw when a flag changes. Render hands every flag, the label text and the resolved contract to
' a ToggleSwitchPainter, which does all the drawing and is disposed with the control. A click
' toggles only when both press and release land inside the control; Enter or Space toggle from the
' keyboard. Toggle is ignored while disabled, but the Checked property can still be set directly.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Theming
Imports JalriRex.Rendering

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOToggleSwitch
    Inherits ControlsBase

    ''' <summary>
    ''' Owned by this control: created with it, used by every Render call and disposed in Dispose.
    ''' </summary>
    Private ReadOnly _painter As New ToggleSwitchPainter()

    ' ── State ───────────────────────────────────────────────────────────────
    Private _text As String = String.Empty
    Private _checked As Boolean
    ''' <summary>
    ''' Hover and pressed are transient pointer state. They are cleared on mouse leave, when
    ''' disabled and on detach, so the switch does not stay drawn as hovered or pressed.
    ''' </summary>
    Private _isHover As Boolean
    Private _isPressed As Boolean
    Private _hasFocus As Boolean

    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToggleSwitch))

    ' ── Events ──────────────────────────────────────────────────────────────
    Public Event CheckedChanged As EventHandler

    ' ── Public API ──────────────────────────────────────────────────────────


    Public Property Text As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            ' Null becomes empty, and an unchanged value returns early, so TextChanged fires only
            ' on a real change and before the redraw request.
            Dim next_ As String = If(value, String.Empty)
            If _text = next_ Then Return
            _text = next_
            RaiseTextChanged()
            InvalidateVisual()
        End Set
    End Property

    Public Property Checked As Boolean
        Get
            Return _checked
        End Get
        Set(ByVal value As Boolean)
            ' Same-value assignments return early, so CheckedChanged is raised only on an actual
            ' flip, before InvalidateVisual. This setter does not check Enabled.
            If _checked = value Then Return
            _checked = value
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Click and keyboard toggling both go through here, so a disabled switch ignores both.
    ''' </summary>
    Public Sub Toggle()
        If Not Enabled Then Return
        Checked = Not Checked
    End Sub

    Public Shared Function Create() As DRAVOLIOToggleSwitch
        Return New DRAVOLIOToggleSwitch()
    End Function

    Public Shared Function [Default]() As DRAVOLIOToggleSwitch
        Return Create()
    End Function

    Public Function SetBounds(ByVal bounds As SKRect) As DRAVOLIOToggleSwitch
        BoundsLogical = bounds
        Return Me
    End Function

    Public Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOToggleSwitch
        Return SetBounds(bounds)
    End Function

    Public Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOToggleSwitch
        ' Width and height are clamped at zero: (10, 10, -5, 20) gives left 10, right 10, top 10,
        ' bottom 30. The SKRect overloads store their rect exactly as given.
        BoundsLogical = New SKRect(x, y, x + Math.Max(0F, width), y + Math.Max(0F, height))
        Return Me
    End Function

    Public Function WithText(ByVal text As String) As DRAVOLIOToggleSwitch
        Me.Text = If(text, String.Empty)
        Return Me
    End Function

    ''' <summary>
    ''' Defaults to True, so CheckedState() turns the switch on. It goes through the setter, so a
    ''' disabled switch still changes.
    ''' </summary>
    Public Function CheckedState(Optional ByVal value As Boolean = True) As DRAVOLIOToggleSwitch
        Checked = value
        Return Me
    End Function

    Public Function Unchecked() As DRAVOLIOToggleSwitch
        Checked = False
        Return Me
    End Function

    Public Function ToggleState() As DRAVOLIOToggleSwitch
        Toggle()
        Return Me
    End Function

    Public Function OnCheckedChanged(ByVal handler As EventHandler) As DRAVOLIOToggleSwitch
        ' A null handler is silently ignored here, unlike the text boxes' OnTextChanged, which
        ' throws.
        If handler IsNot Nothing Then AddHandler CheckedChanged, handler
        Return Me
    End Function

    Public Function OnCheckedChanged(ByVal action As Action(Of DRAVOLIOToggleSwitch, Boolean)) As DRAVOLIOToggleSwitch
        If action Is Nothing Then Return Me
        ' The action receives this switch and Checked read at raise time, which is already the new
        ' state.
        AddHandler CheckedChanged, Sub(sender As Object, e As EventArgs)
                                       action(Me, Me.Checked)
                                   End Sub
        Return Me
    End Function

    ' ── Focus / keyboard ────────────────────────────────────────────────────

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return Enabled AndAlso Visible
    End Function

    Protected Overrides Function OnKeyDown(ByVal ctx As ThemeContext, ByVal keyCode As Keys) As Boolean
        Select Case keyCode
            ' Return and Space toggle and report the key as handled; every other key returns
            ' False.
            Case Keys.Return, Keys.Space
                Toggle()
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' ── Render ──────────────────────────────────────────────────────────────

    Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As ThemeContext, ByVal pixelBounds As SKRect)
        ' When ctx is Nothing, dpi falls back to 1.0, but the painter then returns without drawing
        ' because it needs a context.
        _painter.Draw(canvas, ctx, pixelBounds, _text, If(ctx IsNot Nothing, ctx.Dpi, 1.0F), _isHover, _isPressed, _hasFocus, Enabled, _checked, _contract)
    End Sub

    ' ── Mouse ───────────────────────────────────────────────────────────────

    Protected Overrides Function OnMouseDown(ByVal ctx As ThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        ' A press outside the hit area, or with a non-left button, is not captured and leaves
        ' _isPressed as it was.
        If Not HitTest(ctx, ptPx) Then Return False
        If button <> CInt(MouseButtons.Left) Then Return False
        _isPressed = True
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ByVal ctx As ThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        ' A release toggles only if the press began on this switch and ends inside it. Pressing,
        ' dragging out and releasing clears the pressed look and still returns True, without
        ' toggling. A release with no tracked press returns False.
        If button <> CInt(MouseButtons.Left) Then Return False
        Dim wasPressed As Boolean = _isPressed
        _isPressed = False
        Dim inside As Boolean = HitTest(ctx, ptPx)
        If wasPressed AndAlso inside Then
            Toggle()
            Return True
        ElseIf wasPressed Then
            InvalidateVisual()
            Return True
        End If
        Return False
    End Function

    Protected Overrides Sub OnMouseMove(ByVal ctx As ThemeContext, ByVal ptPx As SKPoint)
        Dim h As Boolean = HitTest(ctx, ptPx)
        ' Redraws only when the hover state flips, not on every move.
        If _isHover <> h Then
            _isHover = h
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal ctx As ThemeContext)
        ' Clearing _isPressed here means a press that leaves the control and is released after
        ' re-entering does not toggle, because OnMouseUp then sees no tracked press.
        Dim wasInteracting As Boolean = Me._isHover OrElse Me._isPressed
        Me._isHover = False
        Me._isPressed = False
        If wasInteracting Then Me.InvalidateVisual()
    End Sub

    Protected Overrides Sub OnGotKeyboardFocus()
        ' The guard avoids a redundant redraw when focus is reported again while already held.
        If Not _hasFocus Then
            _hasFocus = True
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        If Not _hasFocus Then Return
        _hasFocus = False
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnEnabledChanged()
        ' Disabling drops hover and pressed, while enabling keeps the current flags. Either way
        ' the switch is redrawn with the new enabled colours.
        If Not Enabled Then
            _isHover = False
            _isPressed = False
        End If
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Resets every transient flag before the base detaches, so a reattached switch starts
    ''' unhovered, unpressed and unfocused. Checked and Text are kept.
    ''' </summary>
    Protected Overrides Sub OnDetached()
        _isHover = False
        _isPressed = False
        _hasFocus = False
        MyBase.OnDetached()
    End Sub

    ''' <summary>
    ''' A painter disposal error goes to DRAVOLIOExceptionSilencer, so the base Dispose always runs
    ''' afterwards.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Try
                _painter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
