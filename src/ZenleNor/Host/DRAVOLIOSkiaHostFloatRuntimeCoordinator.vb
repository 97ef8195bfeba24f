' Creates and owns a float runtime, registers its default floats, forwards its Invalidated event
' to a host-supplied repaint callback and hands the runtime to the root input coordinator.
' Available bounds in pixels are passed through until disposal, after which the invalidation
' handler is detached.
Option Explicit On
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime

Namespace ZenleNor.Host

    ' =========================================================
    ' DRAVOLIOSkiaHostFloatRuntimeCoordinator.vb
    ' 作用：
    ' 1) 隔離 Host 的 FloatRuntime ownership、default float registration、
    '    available bounds allocation、FloatRuntime.Invalidated subscription 與
    '    RootInput router attachment
    ' =========================================================
    Friend NotInheritable Class DRAVOLIOSkiaHostFloatRuntimeCoordinator
        Implements IDisposable

        Private ReadOnly _runtime As DRAVOLIOFloatRuntime
        ''' <summary>
        ''' Never Nothing: a missing callback is replaced by an empty lambda, so the event handler
        ''' can invoke it without a check.
        ''' </summary>
        Private ReadOnly _invalidate As Action

        Private _disposed As Boolean

        Friend Sub New(input As DRAVOLIOSkiaRootInputCoordinator,
                       invalidate As Action)
            If input Is Nothing Then
                Throw New ArgumentNullException(NameOf(input))
            End If

            _invalidate = If(invalidate, Sub()
                                         End Sub)
            _runtime = New DRAVOLIOFloatRuntime()

            ' Defaults are registered before the Invalidated handler is added, so any invalidation
            ' raised synchronously during registration does not reach the host callback.
            _runtime.RegisterDefaultFloats()

            AddHandler _runtime.Invalidated, AddressOf FloatRuntime_Invalidated

            ' The input coordinator receives the runtime only after it has its default floats and
            ' the invalidation subscription in place.
            input.AttachFloatRuntime(_runtime)
        End Sub

        Friend ReadOnly Property Runtime As DRAVOLIOFloatRuntime
            Get
                Return _runtime
            End Get
        End Property

        ''' <summary>
        ''' Calls after disposal are ignored; the bounds are forwarded in pixels without any DPI
        ''' conversion.
        ''' </summary>
        Friend Sub SetAvailableBoundsPx(boundsPx As SKRect)
            If _disposed Then Return
            If _runtime Is Nothing Then Return

            _runtime.SetAvailableBoundsPx(boundsPx)
        End Sub

        Private Sub FloatRuntime_Invalidated(sender As Object, e As EventArgs)
            Try
                ' An exception from the host callback is swallowed as diagnostic-only, so it does
                ' not propagate back into the runtime that raised the event.
                _invalidate.Invoke()

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, _
                    "HostFloatRuntime.Invalidated", _
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, _
                    "FloatRuntime_Invalidated")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            _disposed = True

            Try
                If _runtime IsNot Nothing Then
                    ' After this handler is removed, later runtime invalidations no longer trigger
                    ' the host repaint callback.
                    RemoveHandler _runtime.Invalidated, AddressOf FloatRuntime_Invalidated
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, _
                    "HostFloatRuntime.Dispose", _
                    "Dispose")
            End Try
        End Sub

    End Class

End Namespace
