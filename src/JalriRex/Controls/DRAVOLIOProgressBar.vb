' Holds a progress value inside a minimum/maximum range and draws it through a
' ProgressBarRenderer, passing the contract resolved once for the type. Every setter replaces NaN
' or infinite input, keeps the minimum at or below the maximum through NormalizeRange, clamps the
' value, and calls InvalidateVisual so the next Render pass sees the new state. The fluent With*,
' state and *Progress methods wrap the plain setters and return the same instance for chaining.
' ValueChanged is raised only from the Value setter, so a range change that clamps the value does
' so without raising it.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Controls

    ''' <summary>
    ''' DRAVOLIOProgressBar — ControlsBase-based horizontal progress bar control.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOProgressBar
        Inherits ControlsBase

        ''' <summary>
        ''' Shared by every instance and handed to each Draw call, so it is resolved once per type
        ''' rather than per control.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOProgressBar))

        ''' <summary>
        ''' Owned by this control and released in Dispose.
        ''' </summary>
        Private ReadOnly _renderer As New ProgressBarRenderer()

        Private _minimum As Double = 0R
        Private _maximum As Double = 100R
        Private _value As Double = 0R
        Private _visualState As DRAVOLIOProgressBarState = DRAVOLIOProgressBarState.Normal

        Public Event ValueChanged As EventHandler

        Public Sub New()
        End Sub

        Public Property Minimum As Double
            Get
                Return _minimum
            End Get
            Set(value As Double)
                ' Non-finite input counts as 0. If the new minimum passes the maximum,
                ' NormalizeRange swaps them, so Minimum = 150 with Maximum 100 gives the range
                ' 100..150.
                If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then value = 0R
                If _minimum <> value Then
                    _minimum = value
                    NormalizeRange()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return _maximum
            End Get
            Set(value As Double)
                ' Non-finite input counts as 100, the field's starting value; an inverted range is
                ' swapped the same way as for Minimum.
                If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then value = 100R
                If _maximum <> value Then
                    _maximum = value
                    NormalizeRange()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                ' Non-finite input falls back to the current minimum. The value is clamped before
                ' comparing, so setting 150 twice on a 0..100 bar raises ValueChanged at most
                ' once.
                If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then value = _minimum
                Dim clamped As Double = Clamp(value, _minimum, _maximum)
                ' Differences under 1e-7 are ignored, which skips both the event and the repaint.
                If Math.Abs(_value - clamped) < 0.0000001R Then Return
                _value = clamped
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public Property VisualState As DRAVOLIOProgressBarState
            Get
                Return _visualState
            End Get
            Set(value As DRAVOLIOProgressBarState)
                If _visualState <> value Then
                    _visualState = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Both bounds are written before one normalization. Setting them one at a time can clamp
        ''' in between: with 0..100 and value 80, Minimum = 200 first swaps to 100..200 and pushes
        ''' the value up to 100.
        ''' </summary>
        Public Sub SetRange(min As Double, max As Double)
            _minimum = min
            _maximum = max
            NormalizeRange()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Percent is clamped to 0..100 and mapped onto the range. For 20..60 at 25%, the value is
        ''' 20 + 40 × 0.25 = 30.
        ''' </summary>
        Public Sub SetPercent(percent As Double)
            percent = Clamp(percent, 0R, 100R)
            Value = _minimum + (_maximum - _minimum) * (percent / 100R)
        End Sub

        ''' <summary>
        ''' Goes through Value, so it stops at the maximum and raises ValueChanged; a negative step
        ''' moves downward.
        ''' </summary>
        Public Sub Increment(Optional stepValue As Double = 1R)
            Value += stepValue
        End Sub

        Public Sub Reset()
            Value = _minimum
        End Sub

        Public Sub Complete()
            Value = _maximum
        End Sub

        Public Sub SetState(state As DRAVOLIOProgressBarState)
            VisualState = state
        End Sub

        ''' <summary>
        ''' Gives 0..1 for drawing and handlers. A zero-width range returns 0 instead of dividing by
        ''' zero; 20..60 with value 30 gives 0.25.
        ''' </summary>
        Public ReadOnly Property ProgressFraction As Single
            Get
                If _maximum <= _minimum Then Return 0.0F
                Return CSng((_value - _minimum) / (_maximum - _minimum))
            End Get
        End Property

        Public Shared Function Create() As DRAVOLIOProgressBar
            Return New DRAVOLIOProgressBar()
        End Function

        ''' <summary>
        ''' Each call builds a new instance with the 0..100 range, value 0 and Normal state.
        ''' </summary>
        Public Shared Function [Default]() As DRAVOLIOProgressBar
            Return Create().WithRange(0R, 100R).WithValue(0R).Normal()
        End Function

        Public Function SetBounds(bounds As SKRect) As DRAVOLIOProgressBar
            BoundsLogical = bounds
            Return Me
        End Function

        Public Function WithBounds(bounds As SKRect) As DRAVOLIOProgressBar
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Negative width or height is treated as 0, so the rectangle's right and bottom never fall
        ''' left of or above its origin.
        ''' </summary>
        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOProgressBar
            BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
            Return Me
        End Function

        Public Function WithRange(min As Double, max As Double) As DRAVOLIOProgressBar
            SetRange(min, max)
            Return Me
        End Function

        Public Function WithValue(value As Double) As DRAVOLIOProgressBar
            Me.Value = value
            Return Me
        End Function

        Public Function WithPercent(percent As Double) As DRAVOLIOProgressBar
            SetPercent(percent)
            Return Me
        End Function

        Public Function WithState(state As DRAVOLIOProgressBarState) As DRAVOLIOProgressBar
            VisualState = state
            Return Me
        End Function

        Public Function Normal() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Normal)
        End Function

        Public Function Success() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Success)
        End Function

        Public Function Warning() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Warning)
        End Function

        Public Function Danger() As DRAVOLIOProgressBar
            Return WithState(DRAVOLIOProgressBarState.Danger)
        End Function

        Public Function IncrementBy(Optional stepValue As Double = 1R) As DRAVOLIOProgressBar
            Increment(stepValue)
            Return Me
        End Function

        Public Function ResetProgress() As DRAVOLIOProgressBar
            Reset()
            Return Me
        End Function

        Public Function CompleteProgress() As DRAVOLIOProgressBar
            Complete()
            Return Me
        End Function

        Public Function OnValueChanged(handler As EventHandler) As DRAVOLIOProgressBar
            If handler IsNot Nothing Then AddHandler ValueChanged, handler
            Return Me
        End Function

        ''' <summary>
        ''' The wrapper reads Value and ProgressFraction when the event fires, so the action sees
        ''' the updated numbers. The lambda is not kept anywhere, so this subscription cannot be
        ''' removed later.
        ''' </summary>
        Public Function OnValueChanged(action As Action(Of DRAVOLIOProgressBar, Double, Single)) As DRAVOLIOProgressBar
            If action IsNot Nothing Then
                AddHandler ValueChanged, Sub(sender, e) action(Me, Value, ProgressFraction)
            End If
            Return Me
        End Function

        Protected Overrides Sub Render(
            canvas As SkiaSharp.SKCanvas,
            ctx As ThemeContext,
            pixelBounds As SKRect)

            ' Nothing is drawn without a canvas or theme context.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            _renderer.Draw(canvas, ctx, pixelBounds, _minimum, _maximum, _value, _visualState, _contract)
        End Sub

        ''' <summary>
        ''' Swaps inverted bounds and then clamps the value, so minimum ≤ value ≤ maximum holds
        ''' after every range change.
        ''' </summary>
        Private Sub NormalizeRange()
            If _maximum < _minimum Then
                Dim tmp As Double = _minimum
                _minimum = _maximum
                _maximum = tmp
            End If
            _value = Clamp(_value, _minimum, _maximum)
        End Sub

        ''' <summary>
        ''' Expects mn ≤ mx; callers pass either normalized bounds or the fixed 0..100.
        ''' </summary>
        Private Shared Function Clamp(v As Double, mn As Double, mx As Double) As Double
            If v < mn Then Return mn
            If v > mx Then Return mx
            Return v
        End Function

        ''' <summary>
        ''' The renderer is released only on an explicit Dispose, not from the finalizer path.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _renderer.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
