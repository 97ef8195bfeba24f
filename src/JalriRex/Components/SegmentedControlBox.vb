' Wraps a SegmentedControl so a SkiaSharp-drawing host can use it. It passes sizing, DPI, drawing
' and pointer input to the inner control, and it asks the host to repaint through the optional
' invalidate callback whenever the inner control reports a change. A selection change, whether set
' through SelectedIndex or produced by a click, starts a 15 ms timer. The timer advances the inner
' control's animation until it reports finished, then stops. The painters are created here and
' shared with the inner control, and Dispose detaches the handlers before releasing them.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex
Imports JalriRex.Rendering
Imports JalriRex.General
Imports JalriRex.Diagnostics
Imports System.Windows.Forms

Namespace JalriRex.Components
    Public NotInheritable Class SegmentedControlBox
            Implements IDisposable

        Private ReadOnly _invalidate As Action
        ''' <summary>
        ''' A Windows Forms timer raises Tick through the message loop of the creating thread, so
        ''' animation steps run on the UI thread alongside the pointer handlers.
        ''' </summary>
        Private ReadOnly _animTimer As New Timer()
        Private ReadOnly _primitives As SurfacePrimitivesPainter
        Private ReadOnly _shadow As SurfaceShadowPainter
        Private ReadOnly _sw As SegmentedControl

        Private _dpi As Single = 1.0F
        Private _hostRect As SKRect = SKRect.Empty

        Public Event SelectedChanged(newIndex As Integer)

        Public Property Enabled As Boolean = True

        Public Sub New(Optional invalidate As Action = Nothing)
            _invalidate = invalidate

            _primitives = New SurfacePrimitivesPainter()
            _shadow = New SurfaceShadowPainter()
            _sw = New SegmentedControl(_primitives, _shadow)
            AddHandler _sw.SelectedChanged, AddressOf OnInnerSelectedChanged

            _animTimer.Interval = 15
            AddHandler _animTimer.Tick, AddressOf OnAnimTick

            ' At a 15 ms tick interval, a 160 ms transition takes about 11 ticks (160 / 15 ≈
            ' 10.7).
            _sw.SetAnimationDurationMs(160)
        End Sub

        Public Property SelectedIndex As Integer
            Get
                Return _sw.SelectedIndex
            End Get
            Set(value As Integer)
                Dim oldOne = _sw.SelectedIndex
                _sw.SelectedIndex = value
                ' Compares after assigning because the inner control decides the stored value;
                ' only an actual change animates and repaints.
                If _sw.SelectedIndex <> oldOne Then
                    StartAnimIfNeeded()
                    SafeInvalidate()
                End If
            End Set
        End Property

        Public ReadOnly Property ItemsCount As Integer
            Get
                Dim items = _sw.Items
                Return If(items Is Nothing, 0, items.Count)
            End Get
        End Property

        Public Sub SetItems(ParamArray labels As String())
            _sw.SetItems(labels)
            SafeInvalidate()
        End Sub

        Public Sub SetDpi(dpi As Single)
            Dim safe = PixelSnap.SafeDpi(dpi)
            ' The tolerance stops re-layout when the same DPI arrives with floating-point noise.
            If Math.Abs(_dpi - safe) < 0.0001F Then Exit Sub

            _dpi = safe
            _sw.SetDpi(_dpi)
            SafeInvalidate()
        End Sub

        Public Function PreferredHeightPx(baseRowHeightPx As Single) As Single
            Return _sw.PreferredHeightPx(baseRowHeightPx)
        End Function

        Public Sub SetHostRect(hostRect As SKRect)
            ' Compares against the stored snapped rect, so this exits early only when the caller
            ' passes a rect that already equals its snapped form.
            If hostRect = _hostRect Then Exit Sub
            _hostRect = PixelSnap.SnapRectHalf(hostRect)
            _sw.SetHostRect(_hostRect)
            SafeInvalidate()
        End Sub

        Public ReadOnly Property HostRect As SKRect
            Get
                Return _hostRect
            End Get
        End Property

        Public Sub Draw(canvas As SKCanvas, ctx As Theming.ThemeContext)
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            _sw.Draw(canvas, ctx)
        End Sub

        Public Function HitTest(x As Single, y As Single) As Boolean
            Return _sw.HitTest(x, y)
        End Function

        Public Sub PointerMove(x As Single, y As Single)
            ' Disabled boxes ignore move, down and up; PointerLeave is not gated, so hover state
            ' can still clear.
            If Not Enabled Then Exit Sub
            If _sw.PointerMove(x, y) Then SafeInvalidate()
        End Sub

        Public Sub PointerLeave()
            If _sw.PointerLeave() Then SafeInvalidate()
        End Sub

        Public Sub PointerDown(x As Single, y As Single)
            If Not Enabled Then Exit Sub
            If _sw.PointerDown(x, y) Then SafeInvalidate()
        End Sub

        Public Sub PointerUp(x As Single, y As Single)
            If Not Enabled Then Exit Sub
            ' A True result from PointerUp means state changed, which may include a new selection
            ' that needs animating.
            If _sw.PointerUp(x, y) Then
                StartAnimIfNeeded()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Subscribers are notified before the animation starts, and StartAnimIfNeeded's guard
        ''' stops this and PointerUp from starting the timer twice.
        ''' </summary>
        Private Sub OnInnerSelectedChanged(newIndex As Integer)
            RaiseEvent SelectedChanged(newIndex)
            StartAnimIfNeeded()
            SafeInvalidate()
        End Sub

        Private Sub StartAnimIfNeeded()
            If _sw.IsAnimating AndAlso Not _animTimer.Enabled Then _animTimer.Start()
        End Sub

        Private Sub OnAnimTick(sender As Object, e As EventArgs)
            ' After the last step, one more invalidate paints the settled frame once the timer is
            ' stopped.
            If _sw.AdvanceAnimation() Then
                SafeInvalidate()
            Else
                _animTimer.Stop()
                SafeInvalidate()
            End If
        End Sub

        Private Sub SafeInvalidate()
            If _invalidate Is Nothing Then Exit Sub
            ' Exceptions from the host callback are swallowed, so a failing repaint cannot break
            ' pointer handling or the timer tick.
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "SafeInvalidate")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Detaching Tick first means no animation step can run against painters that are about
            ' to be disposed.
            RemoveHandler _animTimer.Tick, AddressOf OnAnimTick

            _animTimer.Stop()
            _animTimer.Dispose()

            If _sw IsNot Nothing Then
                RemoveHandler _sw.SelectedChanged, AddressOf OnInnerSelectedChanged
                _sw.Dispose()
            End If
            _shadow?.Dispose()
            _primitives?.Dispose()
        End Sub

    End Class
End Namespace
