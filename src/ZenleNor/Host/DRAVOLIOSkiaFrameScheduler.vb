' Coalesces redraw requests for a SkiaSharp GL control so that at most one dispatcher post and one
' invalidate are outstanding at a time. Ordinary requests take a BeginInvoke turn on the control's
' thread before calling Invalidate, while immediate ones invalidate at once. Both paths are
' dropped while a paint runs, while an invalidate awaits its paint, or, for ordinary requests,
' while a post is queued. Paint code must bracket each paint with NotifyPaintStarted and
' NotifyPaintCompleted, because apart from disposal or an unusable surface only completion clears
' the pending-invalidate flag and replays a request made mid-paint.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports ZenleNor.Diagnostics
Imports ZenleNor.Motion
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaFrameScheduler
        Implements IDisposable

        ''' <summary>
        ''' Borrowed, not owned: Dispose leaves it alone, and every use goes through CanUseSurface
        ''' first.
        ''' </summary>
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' Lock for the four scheduling flags; the BeginInvoke post and the Invalidate call are
        ''' always made after it is released.
        ''' </summary>
        Private ReadOnly _gate As New Object()

        Private _dispatcherPostPending As Boolean
        ''' <summary>
        ''' Stays set from the Invalidate call until NotifyPaintCompleted; while it is set, new
        ''' requests are dropped because the coming paint already covers them.
        ''' </summary>
        Private _surfaceInvalidatePending As Boolean
        Private _paintInProgress As Boolean
        ''' <summary>
        ''' However many requests arrive during one paint, completion replays them as a single
        ''' dispatcher post, so three mid-paint requests give one extra frame.
        ''' </summary>
        Private _frameRequestedDuringPaint As Boolean
        Private _disposed As Boolean

        Friend Sub New(sk As SKGLControl)
            If sk Is Nothing Then
                Throw New ArgumentNullException(NameOf(sk))
            End If

            _sk = sk
        End Sub

        ''' <summary>
        ''' Checks run from the latest stage to the earliest (painting, awaiting paint, post
        ''' queued), so a request attaches to whichever pending stage will already produce a frame.
        ''' </summary>
        Friend Sub RequestFrame(isImmediateInteraction As Boolean)
            If _disposed OrElse Not CanUseSurface() Then Return

            If isImmediateInteraction Then
                RequestImmediateFrame()
                Return
            End If

            Dim postDispatcherInvalidate As Boolean = False

            SyncLock _gate
                If _paintInProgress Then
                    _frameRequestedDuringPaint = True
                    DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedDuringPaint()
                    Return
                End If

                If _surfaceInvalidatePending Then
                    DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedSurfacePending()
                    Return
                End If

                If _dispatcherPostPending Then
                    DRAVOLIOFrameDiagnostics.RecordCoalescedInvalidateRequest()
                    Return
                End If

                _dispatcherPostPending = True
                postDispatcherInvalidate = True
            End SyncLock

            If postDispatcherInvalidate Then
                Me.PostDispatcherInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Same coalescing as RequestFrame minus the queued-post check, so an immediate request
        ''' invalidates now even while a dispatcher turn is queued; that turn then finds the surface
        ''' flag set and does nothing.
        ''' </summary>
        Private Sub RequestImmediateFrame()
            Dim invalidateSurface As Boolean = False

            SyncLock _gate
                If _paintInProgress Then
                    _frameRequestedDuringPaint = True
                    DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedDuringPaint()
                    Return
                End If

                If _surfaceInvalidatePending Then
                    ' A surface invalidate is already pending.
                    DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedSurfacePending()
                    Return
                End If

                _surfaceInvalidatePending = True
                invalidateSurface = True
            End SyncLock

            If invalidateSurface Then
                InvalidateSurfaceNow()
            End If
        End Sub

        Private Sub PostDispatcherInvalidate()
            If _disposed Then Return

            ' The caller has already set the queued-post flag; it is released here, otherwise no
            ' later request could ever post again.
            If Not CanUseSurface() Then
                ClearDispatcherPostPending()
                Return
            End If

            DRAVOLIOFrameDiagnostics.RecordSchedulerDispatcherPost()

            Try
                _sk.BeginInvoke(New MethodInvoker(AddressOf OnDispatcherInvalidateTurn))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaFrameScheduler.PostDispatcherInvalidate",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                ' If posting fails, the queued-post flag is released and the frame is tried
                ' directly instead, so the request is not lost.
                ClearDispatcherPostPending()
                RequestImmediateFrame()
            End Try
        End Sub

        ''' <summary>
        ''' Clearing the queued-post flag first lets new requests queue another turn even when this
        ''' one returns early.
        ''' </summary>
        Private Sub OnDispatcherInvalidateTurn()
            If _disposed Then Return

            Dim invalidateSurface As Boolean = False

            SyncLock _gate
                _dispatcherPostPending = False

                If _paintInProgress Then
                    _frameRequestedDuringPaint = True
                    DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedDuringPaint()
                    Return
                End If

                If _surfaceInvalidatePending Then
                    ' A surface invalidate is already pending for this cycle.
                    DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedSurfacePending()
                    Return
                End If

                _surfaceInvalidatePending = True
                invalidateSurface = True
            End SyncLock

            If invalidateSurface Then
                InvalidateSurfaceNow()
            End If
        End Sub

        Private Sub InvalidateSurfaceNow()
            If _disposed Then Return

            ' Clears the flag the caller set, so the scheduler is not left waiting for a paint
            ' that cannot happen.
            If Not CanUseSurface() Then
                ClearSurfaceInvalidatePending()
                Return
            End If

            DRAVOLIOFrameDiagnostics.RecordSurfaceInvalidate()
            _sk.Invalidate()
        End Sub

        Friend Sub NotifyPaintStarted()
            If _disposed Then Return

            SyncLock _gate
                _paintInProgress = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' A mid-paint request becomes a fresh dispatcher post unless one is already queued.
        ''' </summary>
        Friend Sub NotifyPaintCompleted()
            If _disposed Then Return

            Dim postNext As Boolean = False

            SyncLock _gate
                _paintInProgress = False
                _surfaceInvalidatePending = False
                DRAVOLIOFrameDiagnostics.RecordSchedulerPaintCompleted()

                If _frameRequestedDuringPaint Then
                    _frameRequestedDuringPaint = False

                    If Not _dispatcherPostPending Then
                        _dispatcherPostPending = True
                        postNext = True
                    End If
                End If
            End SyncLock

            If postNext Then
                PostDispatcherInvalidate()
            End If

            ' Runs after every completed paint, outside the lock and after any follow-up post is
            ' queued.
            DRAVOLIOMotionSystem.AdvanceScheduledFrameConsumers()
        End Sub

        Private Sub ClearDispatcherPostPending()
            SyncLock _gate
                _dispatcherPostPending = False
            End SyncLock
        End Sub

        Private Sub ClearSurfaceInvalidatePending()
            SyncLock _gate
                _surfaceInvalidatePending = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' BeginInvoke and Invalidate both need a live control with a created window handle.
        ''' </summary>
        Private Function CanUseSurface() As Boolean
            If _sk Is Nothing Then Return False
            If _sk.IsDisposed Then Return False
            If Not _sk.IsHandleCreated Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The flag is set first so every entry point, including an already queued dispatcher turn,
        ''' returns early.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            _disposed = True

            SyncLock _gate
                _dispatcherPostPending = False
                _surfaceInvalidatePending = False
                _paintInProgress = False
                _frameRequestedDuringPaint = False
            End SyncLock
        End Sub
    End Class
End Namespace
