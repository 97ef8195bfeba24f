' Ties an SKGLControl's paint, resize and key-preview events to a runtime and a render
' coordinator. Handlers are attached in the constructor, so events can reach the runtime before
' Setup runs. Setup then rebuilds once and requests a repaint. Each paint is bracketed by
' NotifyPaintStarted and NotifyPaintCompleted around the render coordinator's OnPaintSurface.
' Dispose marks the object disposed first, which makes every handler return early, then detaches
' them; it does not dispose the control, runtime or render coordinator.
Option Strict On
Option Explicit On

Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host

    ''' <summary>
    ''' Encapsulates creation of managed resources for SKGLControl, event wiring, and paint-time runtime flow.
    ''' Also provides centralized disposal cleanup so the public entry point only needs to call Setup or Dispose.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostLifecycleCoordinator
        Implements IDisposable

        Private ReadOnly _sk As SkiaSharp.Views.Desktop.SKGLControl
        Private ReadOnly _runtime As DRAVOLIOSkiaHostRuntime
        Private ReadOnly _render As DRAVOLIOSkiaHostRenderCoordinator
        ''' <summary>
        ''' Repaint request callback; never Nothing after construction because a missing one is
        ''' replaced by a no-op lambda.
        ''' </summary>
        Private ReadOnly _invalidate As Action

        Private _isSetup As Boolean
        Private _disposed As Boolean
        Private _eventsAttached As Boolean

        Friend Sub New(
            sk As SkiaSharp.Views.Desktop.SKGLControl,
            runtime As DRAVOLIOSkiaHostRuntime,
            render As DRAVOLIOSkiaHostRenderCoordinator,
            invalidate As Action)

            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            If render Is Nothing Then Throw New ArgumentNullException(NameOf(render))

            _sk = sk
            _runtime = runtime
            _render = render
            _invalidate = If(invalidate, Sub() Return)
            AttachHostEvents()
        End Sub


        Friend Sub Setup()
            ' Runs at most once: a second call, or any call after Dispose, does nothing.
            If _disposed OrElse _isSetup Then Return

            _isSetup = True
            _runtime.RebuildIfNeeded(True)
            _invalidate.Invoke()
        End Sub

        Private Sub AttachHostEvents()
            ' Guard keeps handlers from being added twice, which would make each event run its
            ' handler twice.
            If _eventsAttached Then Return

            AddHandler _sk.PaintSurface, AddressOf Sk_PaintSurface
            AddHandler _sk.Resize, AddressOf Sk_Resize
            AddHandler _sk.PreviewKeyDown, AddressOf Sk_PreviewKeyDown
            _eventsAttached = True
        End Sub

        Private Sub DetachHostEvents()
            If Not _eventsAttached Then Return

            ' Each RemoveHandler has its own Try so a failure detaching one event still lets the
            ' others be removed; errors go to the silencer with a tag naming the event.
            Try
                RemoveHandler _sk.PaintSurface, AddressOf Sk_PaintSurface
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostLifecycle.DetachPaintSurface")
            End Try

            Try
                RemoveHandler _sk.Resize, AddressOf Sk_Resize
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostLifecycle.DetachResize")
            End Try

            Try
                RemoveHandler _sk.PreviewKeyDown, AddressOf Sk_PreviewKeyDown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostLifecycle.DetachPreviewKeyDown")
            End Try

            _eventsAttached = False
        End Sub

        Private Sub Sk_PaintSurface(sender As Object, e As SkiaSharp.Views.Desktop.SKPaintGLSurfaceEventArgs)
            If _disposed Then Return

            _runtime.NotifyPaintStarted()
            Try
                _render.OnPaintSurface(e)
            Finally
                _runtime.NotifyPaintCompleted()
            End Try
        End Sub

        Private Sub Sk_Resize(sender As Object, e As EventArgs)
            If _disposed Then Return
            _runtime.OnResize()
        End Sub

        Private Sub Sk_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
            If _disposed OrElse e Is Nothing Then Return

            ' Marking these navigation keys as input keys makes WinForms deliver them to the
            ' control's key events instead of using them for focus movement or dialog handling.
            Select Case e.KeyCode
                Case Keys.Tab, Keys.Return, Keys.Escape, Keys.Space, Keys.Left, Keys.Right, Keys.Up, Keys.Down,
                     Keys.Home, Keys.End, Keys.PageUp, Keys.PageDown
                    e.IsInputKey = True
            End Select
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            ' Set before detaching so a paint, resize or key event raised meanwhile is ignored,
            ' and a repeated Dispose returns at once.
            _disposed = True
            Try
                DetachHostEvents()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "HostLifecycle.Dispose")
            End Try
        End Sub

    End Class

End Namespace
