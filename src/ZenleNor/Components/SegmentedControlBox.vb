' Wraps a SegmentedControl for a host. It creates and owns the painters, forwards DPI, host rect,
' drawing and pointer input, and asks the host to repaint through an optional invalidate callback
' whenever the inner control reports a change. The inner control only records a glide, so this
' wrapper drives it with a motion timeline runner whose frames feed SetAnimationProgress and whose
' completion calls CompleteAnimation. Inner SelectedChanged events are raised again here and also
' start the runner, so both pointer and property selection animate. Dispose stops the runner
' before tearing down the control and the painters.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Rendering
Imports ZenleNor.Motion
Imports ZenleNor.General
Imports ZenleNor.Diagnostics


Namespace ZenleNor.Components
''' <summary>
'''  SegmentedControlBox  -  Public wrapper around SegmentedControl
'''  Exposes public API, routes input events, triggers redraw
''' </summary>
Friend NotInheritable Class SegmentedControlBox
Implements IDisposable

    ''' <summary>
    ''' The host's repaint hook. When it is Nothing, state still updates but nothing requests a new
    ''' frame.
    ''' </summary>
    Private ReadOnly _invalidate As Action

    ' Shared shadow painter, created once and owned by this Box.
    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
    Private ReadOnly _shadow As DRAVOLIOShadowPainter
    Private ReadOnly _segmentedControl As SegmentedControl

    Private _dpi As Single = 1.0F
    Private _hostRect As SKRect = SKRect.Empty
    Private _disposed As Boolean
    ''' <summary>
    ''' The running selection glide, or Nothing. Each start disposes the previous runner, so at most
    ''' one exists at a time.
    ''' </summary>
    Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner

    Friend Event SelectedChanged(newIndex As Integer)
    ''' <summary>
    ''' Gates only PointerMove, PointerDown and PointerUp. PointerLeave, drawing, hit testing and
    ''' programmatic selection keep working while disabled.
    ''' </summary>
    Friend Property Enabled As Boolean = True

    Friend Sub New(Optional invalidate As Action = Nothing)

        _invalidate = invalidate

        _primitives = New DRAVOLIOVisualPrimitivesPainter()
        _shadow = New DRAVOLIOShadowPainter()
        _segmentedControl = New SegmentedControl(_primitives, _shadow)

        ' Routes every inner selection change into this class's event and animation start. Dispose
        ' removes the handler again.
        AddHandler _segmentedControl.SelectedChanged, AddressOf OnInnerSelectedChanged

    End Sub

    ' ------------------ Selection ------------------
    Friend Property SelectedIndex As Integer
        Get
            If _disposed Then Return 0
            Return _segmentedControl.SelectedIndex
        End Get
        Set(value As Integer)

            If _disposed Then Return
            ' Comparing before and after means a clamped or unchanged value causes no animation
            ' restart and no repaint.
            Dim before As Integer = _segmentedControl.SelectedIndex
            _segmentedControl.SelectedIndex = value

            If _segmentedControl.SelectedIndex <> before Then
                StartAnimIfNeeded()
                SafeInvalidate()
            End If

        End Set
    End Property

    ' ------------------ Items ------------------
    Friend ReadOnly Property ItemsCount As Integer
        Get
            If _disposed Then Return 0
            Dim v As IReadOnlyList(Of String) = _segmentedControl.Items
            Return If(v Is Nothing, 0, v.Count)
        End Get
    End Property

    Friend ReadOnly Property Items As IReadOnlyList(Of String)
        Get
            ' After disposal this returns an empty array instead of touching the disposed control.
            If _disposed Then Return Array.Empty(Of String)()
            Return _segmentedControl.Items
        End Get
    End Property

    Friend Sub SetItems(ParamArray labels() As String)
        If _disposed Then Return
        ' The runner stops first because the inner SetItems resets the glide state that the runner
        ' would otherwise keep driving.
        StopSelectionMotion()
        _segmentedControl.SetItems(labels)
        SafeInvalidate()
    End Sub

    ' ------------------ DPI / size ------------------
    Friend Sub SetDpi(dpi As Single)
        If _disposed Then Return
        ' Applies the same normalization and threshold as the inner control, so both hold the same
        ' DPI and tiny changes cause no repaint.
        Dim d As Single = PixelSnap.SafeDpi(dpi)
        If Math.Abs(Me._dpi - d) < 0.0001F Then Return
        Me._dpi = d

        _segmentedControl.SetDpi(Me._dpi)
        SafeInvalidate()

    End Sub

    ' Preferred height is defined by the inner SegmentedControl
    Friend Function PreferredHeightPx(baseRowHeightPx As Single) As Single

        If _disposed Then Return 0F
        Return Me._segmentedControl.PreferredHeightPx(baseRowHeightPx)
    End Function

    Friend Sub SetHostRect(hostRect As SKRect)

        If _disposed Then Return

        ' The snapped rect is compared with the stored snapped rect. The control passes its rect
        ' on every render, so an unsnapped rect would otherwise ask for a new frame each time.
        Dim snapped As SKRect = PixelSnap.SnapRectHalf(hostRect)
        If snapped = Me._hostRect Then Return

        Me._hostRect = snapped

        _segmentedControl.SetHostRect(Me._hostRect)
        SafeInvalidate()

    End Sub

    Friend ReadOnly Property HostRect As SKRect
        Get
            Return _hostRect
        End Get
    End Property

    ' ------------------ Draw ------------------
    Friend Sub Draw(canvas As SKCanvas,
                    ctx As JalriRexContext)

        If _disposed Then Return
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return

        ' The inner control returns early while its host rect is empty, so drawing before
        ' SetHostRect paints nothing.
        _segmentedControl.Draw(canvas, ctx)

    End Sub

    ' ------------------ Hit test ------------------
    Friend Function HitTest(x As Single, y As Single) As Boolean

        If _disposed Then Return False
        Return Me._segmentedControl.HitTest(x, y)
    End Function

    Friend Sub PointerMove(x As Single, y As Single)

        If _disposed Then Return
        If Not Enabled Then Return

        Dim changed As Boolean = Me._segmentedControl.PointerMove(x, y)
        If changed Then SafeInvalidate()
    End Sub

    Friend Sub PointerLeave()

        ' Runs even when disabled, so hover and press state are always cleared when the pointer
        ' leaves.
        If _disposed Then Exit Sub
        Dim changed As Boolean = Me._segmentedControl.PointerLeave()
        If changed Then SafeInvalidate()

    End Sub

    Friend Function PointerDown(x As Single, y As Single) As Boolean

        If _disposed Then Return False
        If Not Enabled Then Return False
        Dim changed As Boolean = Me._segmentedControl.PointerDown(x, y)
        If changed Then SafeInvalidate()
        Return changed
    End Function

    Friend Function PointerUp(x As Single, y As Single) As Boolean

        If _disposed Then Return False
        If Not Enabled Then Return False
        Dim clicked As Boolean = Me._segmentedControl.PointerUp(x, y)
        ' True for any release of an active press. A runner that is already gliding is left to
        ' finish; otherwise StartAnimIfNeeded starts one only when the inner control is animating.
        If clicked Then
            If _selectionMotionRunner Is Nothing Then StartAnimIfNeeded()
            SafeInvalidate()
        End If

        Return clicked

    End Function

    ' ------------------ Indicator animation ------------------
    Private Sub OnInnerSelectedChanged(newIndex As Integer)

        ' Runs synchronously inside the inner setter or SetItems, so subscribers to this event see
        ' the new index before this class starts the runner.
        If _disposed Then Return
        RaiseEvent SelectedChanged(newIndex)
        ' Inner selection can change from keyboard/internal paths, so keep
        ' motion startup here as a safety net in addition to PointerUp().
        StartAnimIfNeeded()
        SafeInvalidate()

    End Sub

    ''' <summary>
    ''' Always disposes the current runner first. When the inner control is gliding, it plans a
    ''' SelectionMove transition from 0 to 1. If the motion system says not to animate, the glide
    ''' finishes at once so the indicator lands on the target.
    ''' </summary>
    Private Sub StartAnimIfNeeded()

        If _disposed Then Exit Sub
        If Not Me._segmentedControl.IsAnimating Then
            StopSelectionMotion()
            Return
        End If

        StopSelectionMotion()

        Dim transitionPlan As DRAVOLIOMotionTransitionPlan =
        DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.SelectionMove, 0F, 1F)

        If Not transitionPlan.ShouldAnimate Then
            Me._segmentedControl.CompleteAnimation()
            SafeInvalidate()
            Exit Sub
        End If

        ' The runner gets SafeInvalidate and the two frame handlers as callbacks, and these
        ' handlers are the only path by which it changes the inner control.
        _selectionMotionRunner =
        DRAVOLIOMotionSystem.CreateTimelineRunner(Me,
                                             "SegmentedControlBox.SelectionMove",
                                             transitionPlan,
                                             AddressOf SafeInvalidate,
                                             AddressOf ApplySelectionMotionFrame,
                                             AddressOf CompleteSelectionMotionFrame)

        _selectionMotionRunner.Start()

    End Sub

    Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)

        If _disposed OrElse frame Is Nothing Then Exit Sub
        ' frame.Value is passed as the progress. The inner control clamps it and ignores it once
        ' the glide has ended.
        Me._segmentedControl.SetAnimationProgress(frame.Value)
        SafeInvalidate()

    End Sub

    Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)

        If _disposed Then Exit Sub
        ' The runner reference is cleared even when no frame arrives, so a later PointerUp can
        ' start a fresh runner.
        If frame IsNot Nothing Then Me._segmentedControl.CompleteAnimation()
        _selectionMotionRunner = Nothing
        SafeInvalidate()

    End Sub

    Private Sub StopSelectionMotion()

        If _selectionMotionRunner Is Nothing Then Exit Sub
        _selectionMotionRunner.Dispose()
        _selectionMotionRunner = Nothing

    End Sub

    ''' <summary>
    ''' Exceptions from the host callback are swallowed, so a failing repaint never breaks input or
    ''' animation handling.
    ''' </summary>
    Private Sub SafeInvalidate()

        If _disposed OrElse _invalidate Is Nothing Then Exit Sub

        Try
            _invalidate.Invoke()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(SafeInvalidate))
        End Try

    End Sub

    ' ------------------ Dispose ------------------
    Public Sub Dispose() Implements IDisposable.Dispose

        If _disposed Then Exit Sub
        _disposed = True

        ' The runner stops first so that none of its callbacks reaches the control after disposal.
        ' The handler is removed before disposal for the same reason.
        StopSelectionMotion()

        If _segmentedControl IsNot Nothing Then
            RemoveHandler _segmentedControl.SelectedChanged, AddressOf OnInnerSelectedChanged
            _segmentedControl.Dispose()
        End If

        ' The painters created in the constructor are disposed last, after the control that used
        ' them.
        If _shadow IsNot Nothing Then _shadow.Dispose()
        If _primitives IsNot Nothing Then _primitives.Dispose()

    End Sub

End Class
End Namespace
