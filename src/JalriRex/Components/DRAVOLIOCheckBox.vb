' A keyboard-focusable checkbox control that keeps its label and checked value and tracks hover,
' press and focus from the ControlsBase input callbacks. Render passes all of that state to a
' per-instance CheckBoxPainter. A left-button press followed by a release inside the control
' toggles Checked, which raises CheckedChanged and invalidates. The component contract is resolved
' once for the type and shared by all instances.
Option Strict On
Option Explicit On
Option Infer Off

Imports JalriRex.Controls

Imports SkiaSharp
Imports JalriRex.Architecture

Namespace JalriRex.Components

Public NotInheritable Class DRAVOLIOCheckBox
    Inherits ControlsBase

    ''' <summary>
    ''' Resolved once per type. If resolution throws, the shared initialiser fails and every later
    ''' use of DRAVOLIOCheckBox fails with it.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCheckBox))

    ''' <summary>
    ''' Each control owns its own painter and releases it in Dispose(disposing).
    ''' </summary>
    Private ReadOnly _painter As New CheckBoxPainter()

    ' ---------------- Data ----------------
    Private _text As String = String.Empty
    ''' <summary>
    ''' Set only through the Checked property, so every change raises CheckedChanged.
    ''' </summary>
    Private _checked As Boolean
    ''' <summary>
    ''' The hover, press and focus flags only affect drawing; focus loss, pointer leave or cancel,
    ''' disabling and detaching each clear some of them.
    ''' </summary>
    Private _isHover As Boolean
    Private _isPressed As Boolean
    Private _hasFocusVisual As Boolean


    Public Event CheckedChanged As EventHandler

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(text As String)
        Me.New()
        Me.Text = text ' Use property to trigger invalidation
    End Sub

    ''' <summary>
    ''' Passing Nothing leaves Text empty. Setting Checked to False on a new instance is a no-op, so
    ''' no CheckedChanged is raised in the default case.
    ''' </summary>
    Public Shared Function Create(Optional text As String = Nothing, Optional isChecked As Boolean = False) As DRAVOLIOCheckBox
        Dim checkBox As New DRAVOLIOCheckBox()
        If text IsNot Nothing Then
            checkBox.Text = text
        End If
        checkBox.Checked = isChecked
        Return checkBox
    End Function

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so assigning Nothing to an already empty label
            ' raises no event and does not invalidate.
            Dim nextValue As String = If(value, String.Empty)
            If _text = nextValue Then Return
            _text = nextValue
            RaiseTextChanged()
            InvalidateVisual()
        End Set
    End Property

    Public Property Checked As Boolean
        Get
            Return _checked
        End Get
        Set(value As Boolean)
            If _checked = value Then Return
            _checked = value
            ' The field is updated before the event is raised, so handlers read the new value.
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    ' ---------------- Fluent Layout APIs ----------------
    Public Sub SetBounds(bounds As SKRect)
        SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Sub

    Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        ' Negative sizes clamp to zero: SetBounds(10, 10, -5, 20) gives (10, 10, 10, 30).
        BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
    End Sub

    Public Function WithBounds(bounds As SKRect) As DRAVOLIOCheckBox
        SetBounds(bounds)
        Return Me
    End Function

    Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOCheckBox
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithText(value As String) As DRAVOLIOCheckBox
        Me.Text = value
        Return Me
    End Function

    Public Function WithChecked(Optional value As Boolean = True) As DRAVOLIOCheckBox
        Checked = value
        Return Me
    End Function

    ''' <summary>
    ''' Ignored while disabled. The Checked setter itself has no Enabled check, so SetChecked and
    ''' WithChecked still change a disabled box.
    ''' </summary>
    Public Sub Toggle()
        If Not Enabled Then Return
        Checked = Not Checked
    End Sub

    Public Sub SetChecked(value As Boolean)
        Checked = value
    End Sub

    Public Sub SetFocusVisual(value As Boolean)
        SetKeyboardFocusInternal(value)
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnGotKeyboardFocus()
        _hasFocusVisual = True
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        _hasFocusVisual = False
        ' Clearing the press here means a mouse-up that arrives after focus is lost will not
        ' toggle the box.
        _isPressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As Theming.ThemeContext)
        _isPressed = False
        _isHover = False
        InvalidateVisual()
    End Sub

    ' ---------------- Rendering ----------------
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRex.Theming.ThemeContext, pixelBounds As SKRect)
        ' When ctx is Nothing a dpi of 1.0 is passed, though the painter then returns without
        ' drawing.
        _painter.Draw(canvas, ctx, pixelBounds, _text, If(ctx IsNot Nothing, ctx.Dpi, 1.0F), _isHover, _isPressed, _hasFocusVisual, Enabled, _checked, _contract)
    End Sub

    ' ---------------- Input (ControlsBase driven) ----------------
    Protected Overrides Function OnMouseDown(ctx As JalriRex.Theming.ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Only the left button counts. The method returns True only when it takes a press that
        ' hits the control.
        If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False
        If Not HitTest(ctx, ptPx) Then Return False
        _isPressed = True
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As JalriRex.Theming.ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False
        ' The press is always cleared first. Pressing inside, dragging out and releasing outside
        ' leaves the box unchanged, but it still invalidates and returns True because a press was
        ' in progress.
        Dim hadPress As Boolean = _isPressed
        _isPressed = False
        If hadPress AndAlso HitTest(ctx, ptPx) Then
            ' Standard behavior: press+release inside toggles.
            Toggle()
            Return True
        End If
        If hadPress Then InvalidateVisual()
        Return hadPress
    End Function

    Protected Overrides Sub OnMouseMove(ctx As JalriRex.Theming.ThemeContext, ptPx As SKPoint)
        Dim newHover As Boolean = HitTest(ctx, ptPx)
        ' Invalidates only when the hover result changes, not on every move.
        If _isHover = newHover Then Return
        _isHover = newHover
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseLeave(ctx As JalriRex.Theming.ThemeContext)
        If _isHover OrElse _isPressed Then
            _isHover = False
            _isPressed = False
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As JalriRex.Theming.ThemeContext)
        If _isPressed Then
            _isPressed = False
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged()
        If Not Enabled Then
            _isHover = False
            _isPressed = False
        End If
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' State is cleared without invalidating, so it starts fresh if the control is attached again.
    ''' </summary>
    Protected Overrides Sub OnDetached()
        _isHover = False
        _isPressed = False
        _hasFocusVisual = False
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The painter is released only on explicit disposal, not when disposing is False.
            _painter.Dispose()
        End If
    End Sub

End Class

End Namespace
