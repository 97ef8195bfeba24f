' Handles teardown and the once-only opened and closed notifications. Dispose is idempotent. It
' drops the session and transient state, then releases the scroll adapter and the three painters,
' each in its own guarded block so that one failure does not skip the rest. It then raises closed.
' The _openedRaised and _closedRaised flags make each callback fire at most once, whether the
' close arrives through DetachSession, Dispose or both.
Option Strict On
Option Explicit On

Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components.ListPopup

    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set first, so re-entrant calls and every other disposed-guarded route
            ' stop early while cleanup runs.
            _disposed = True

            _session = Nothing
            _hoverIndex = -1
            _isOverScrollbar = False
            _scrollDragging = False

            Try
                If _scroll IsNot Nothing Then
                    _scroll.Dispose()
                End If
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            Finally
                ' The adapter field is cleared even when its Dispose throws, so no later code can
                ' reach a disposed adapter.
                _scroll = Nothing
            End Try

            Try
                _rowPainter.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try

            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try

            Try
                _shadowPainter.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try

            RaiseClosedOnce()
        End Sub

        Private Sub RaiseOpenedOnce()
            If _openedRaised Then Return

            ' The flag is set before invoking, so a callback that throws or re-enters cannot cause
            ' a second call.
            _openedRaised = True
            Try
                _onOpened?.Invoke()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "RaiseOpenedOnce")
            End Try
        End Sub

        Private Sub RaiseClosedOnce()
            If _closedRaised Then Return

            _closedRaised = True
            Try
                _onClosed?.Invoke()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "RaiseClosedOnce")
            End Try
        End Sub

        Private Sub RequestCloseAfterChoose()
            ' Does nothing once the session is detached or disposed. Otherwise the popup is closed
            ' with the Accepted reason.
            Dim session = _session
            If session Is Nothing Then Return

            Try
                session.Close(ZenleNor.FloatRuntime.DRAVOLIOFloatCloseReason.Accepted)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "RequestCloseAfterChoose")
            End Try
        End Sub

    End Class

End Namespace
