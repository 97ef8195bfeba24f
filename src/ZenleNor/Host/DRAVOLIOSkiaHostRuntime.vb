' Drives repainting and resize handling for a Skia GL control. Frame requests go to a frame
' scheduler built around the same control, and a 250 ms visual pulse timer keeps asking it for
' non-immediate frames while enabled. OnResize marks a resize pulse and rebuilds if the client
' size changed. It then paints the resized frame at once and posts a single deferred commit. The
' commit rebuilds again, ends the pulse unless a newer resize came in, and asks the caller to
' invalidate. The pulse flag, pulse token, dirty flag and scheduled flag together keep at most one
' commit queued and catch resizes that land mid-commit.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp.Views.Desktop
Imports ZenleNor.Host
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host

    Friend NotInheritable Class DRAVOLIOSkiaHostRuntime
        Implements IDisposable

        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _frameScheduler As DRAVOLIOSkiaFrameScheduler

        ''' <summary>
        ''' The rebuild action runs whenever RebuildIfNeeded sees a changed size or is forced. The
        ''' external invalidate runs after each commit. The resize-begin callback runs only on the
        ''' first resize of a burst.
        ''' </summary>
        Private ReadOnly _rebuildAction As Action
        Private ReadOnly _requestInvalidateExternal As Action
        Private ReadOnly _onResizeBegin As Action

        ''' <summary>
        ''' True from the first OnResize of a burst until a commit completes with no newer resize;
        ''' readable through ResizePulse.
        ''' </summary>
        Private _resizePulse As Boolean
        ''' <summary>
        ''' Bumped on every OnResize, so a commit can tell whether a resize arrived while its
        ''' rebuild ran.
        ''' </summary>
        Private _resizePulseToken As Integer
        ''' <summary>
        ''' Set while a commit is posted and not yet run; keeps a burst of resizes from queuing more
        ''' than one commit.
        ''' </summary>
        Private _resizeCommitScheduled As Boolean
        ''' <summary>
        ''' Set by each OnResize and cleared by the commit before its rebuild; still set afterwards
        ''' means another commit is needed.
        ''' </summary>
        Private _resizeDirty As Boolean

        Private ReadOnly _visualPulseTimer As New Timer
        Private _visualPulseEnabled As Boolean

        Private _disposed As Boolean

        ''' <summary>
        ''' Starting at -1 guarantees the first positive client size differs, so the first
        ''' RebuildIfNeeded always rebuilds.
        ''' </summary>
        Private _lastClientW As Integer = -1
        Private _lastClientH As Integer = -1

        Friend Sub New(
        sk As SKGLControl,
        rebuildAction As Action,
        requestInvalidateExternal As Action,
        Optional onResizeBegin As Action = Nothing)

            If sk Is Nothing Then Throw New ArgumentNullException("sk")
            If rebuildAction Is Nothing Then Throw New ArgumentNullException("rebuildAction")
            If requestInvalidateExternal Is Nothing Then Throw New ArgumentNullException("requestInvalidateExternal")

            _sk = sk
            _frameScheduler = New DRAVOLIOSkiaFrameScheduler(_sk)
            _rebuildAction = rebuildAction
            _requestInvalidateExternal = requestInvalidateExternal
            _onResizeBegin = onResizeBegin

            ' The timer is only configured here; StartVisualPulse starts it.
            _visualPulseTimer.Interval = 250
            AddHandler _visualPulseTimer.Tick, AddressOf OnVisualPulseTick
        End Sub
        ''' <summary>
        ''' Idempotent, and a no-op after Dispose or before the control's handle exists, so the
        ''' pulse must be started after handle creation.
        ''' </summary>
        Friend Sub StartVisualPulse()
            If _disposed Then Exit Sub
            If Not CanInvokeOnSurface() Then Exit Sub
            If _visualPulseEnabled Then Exit Sub

            _visualPulseEnabled = True

            _visualPulseTimer.Start()
        End Sub

        Friend Sub StopVisualPulse()
            ' The flag is cleared before Stop, so if Stop throws, the next tick sees it false and
            ' tries to stop again.
            _visualPulseEnabled = False

            Try
                _visualPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                category:=DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                memberName:="StopVisualPulse",
                sourceFile:="D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                sourceLine:=86
                )
            End Try
        End Sub

        ''' <summary>
        ''' While the pulse is on, each tick requests a non-immediate frame. A tick arriving after
        ''' the flag was cleared stops the timer instead.
        ''' </summary>
        Private Sub OnVisualPulseTick(sender As Object, e As EventArgs)
            If _disposed Then Exit Sub

            If Not _visualPulseEnabled Then
                StopVisualPulse()
                Exit Sub
            End If

            If Not CanInvokeOnSurface() Then Exit Sub

            RequestInvalidate(False)
        End Sub
        Friend ReadOnly Property ResizePulse As Boolean
            Get
                Return _resizePulse
            End Get
        End Property

        Friend Sub InvalidateNow()
            If Not CanInvokeOnSurface() Then Exit Sub

            ' Unlike RequestInvalidate, the request is only recorded when the surface can actually
            ' take it.
            DRAVOLIOFrameDiagnostics.RecordInvalidateRequest(True)
            _frameScheduler.RequestFrame(True)
        End Sub

        Friend Sub RequestInvalidate(isImmediateInteraction As Boolean)
            ' The request is recorded before the surface check, so dropped requests are still
            ' counted.
            DRAVOLIOFrameDiagnostics.RecordInvalidateRequest(isImmediateInteraction)
            If Not CanInvokeOnSurface() Then Exit Sub

            _frameScheduler.RequestFrame(isImmediateInteraction)
        End Sub

        Friend Sub NotifyPaintStarted()
            If _frameScheduler Is Nothing Then Exit Sub
            _frameScheduler.NotifyPaintStarted()
        End Sub

        Friend Sub NotifyPaintCompleted()
            If _frameScheduler Is Nothing Then Exit Sub
            _frameScheduler.NotifyPaintCompleted()
        End Sub
        ''' <summary>
        ''' Example: last size 800x600 and the control still 800x600 with force False gives no
        ''' rebuild; 1024x600 stores the new size and rebuilds. A zero or negative size (for example
        ''' while minimized) returns early without updating the stored size.
        ''' </summary>
        Friend Sub RebuildIfNeeded(force As Boolean)
            If _sk Is Nothing OrElse _sk.IsDisposed Then Exit Sub

            Dim w As Integer = _sk.ClientSize.Width
            Dim h As Integer = _sk.ClientSize.Height

            If w <= 0 OrElse h <= 0 Then Exit Sub

            If force OrElse w <> _lastClientW OrElse h <> _lastClientH Then
                _lastClientW = w
                _lastClientH = h
                _rebuildAction.Invoke()
            End If
        End Sub
        ''' <summary>
        ''' The pulse, token and dirty flag are set before the rebuild so a commit already queued
        ''' sees this resize. A rebuild failure is swallowed so the immediate frame and the commit
        ''' still happen.
        ''' </summary>
        Friend Sub OnResize()
            If _sk Is Nothing OrElse _sk.IsDisposed Then Exit Sub

            Dim wasPulsing As Boolean = _resizePulse

            _resizePulse = True
            _resizePulseToken += 1
            _resizeDirty = True

            If Not wasPulsing Then
                ' Fires only when no pulse was active, i.e. on the first resize since the last
                ' completed commit.
                Me._onResizeBegin?.Invoke()
            End If

            Try
                RebuildIfNeeded(False)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.Resize.Rebuild",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "OnResize",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                    183
                )
            End Try

            ' Painting synchronously shows the resized frame during the drag; the commit then runs
            ' after the queued messages.
            PresentResizeFrameNow()
            ScheduleResizeCommit()
        End Sub
        Private Sub PresentResizeFrameNow()
            If _disposed Then Exit Sub
            If Not CanInvokeOnSurface() Then Exit Sub

            Try
                ' Invalidate and Update force WM_PAINT to be processed
                ' right away, so the resized frame is presented at once.
                ZenleNor.Diagnostics.DRAVOLIOFrameDiagnostics.RecordInvalidateRequest(True)
                ZenleNor.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSurfaceInvalidate()
                ' Invalidate followed by Update makes the control paint synchronously rather than
                ' waiting for the message loop.
                _sk.Invalidate()
                _sk.Update()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.Resize.PresentFrame",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "PresentResizeFrameNow",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                    202
                )
                ' If the synchronous paint fails, an immediate request to the scheduler is the
                ' fallback.
                RequestInvalidate(True)
            End Try
        End Sub

        Private Sub ScheduleResizeCommit()
            If _disposed Then Exit Sub
            ' Without a usable surface, the pulse and scheduled flags are reset so they cannot
            ' stay stuck on.
            If Not CanInvokeOnSurface() Then
                _resizePulse = False
                _resizeCommitScheduled = False
                Exit Sub
            End If
            If _resizeCommitScheduled Then Exit Sub

            _resizeCommitScheduled = True

            Try
                ' BeginInvoke posts the commit to the control's message queue, so it runs after
                ' the current resize handling returns.
                _sk.BeginInvoke(CType(AddressOf CommitPendingResize, MethodInvoker))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.ScheduleResizeCommit.BeginInvoke",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "ScheduleResizeCommit",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                    223
                )
                _resizeCommitScheduled = False
                ' If posting fails, the commit runs inline instead, with the scheduled flag
                ' already reset.
                CommitPendingResize()
            End Try
        End Sub
        Private Sub CommitPendingResize()
            If _disposed Then Exit Sub
            ' Clearing the flag first lets a resize during this commit's rebuild post a fresh
            ' commit.
            _resizeCommitScheduled = False

            If Not CanInvokeOnSurface() Then
                _resizePulse = False
                Exit Sub
            End If

            Dim stamp As Integer = _resizePulseToken
            _resizeDirty = False

            RebuildIfNeeded(False)

            ' Example: the snapshot is 5 and the rebuild triggers OnResize (token 6). The pulse
            ' then stays on, the dirty flag is set again, and a new commit is scheduled below.
            If stamp = _resizePulseToken Then _resizePulse = False

            Try
                _requestInvalidateExternal.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.CommitPendingResize.Invalidate",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "CommitPendingResize",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                    251
                )
                ' If the caller's invalidate throws, a non-immediate scheduler request is the
                ' fallback.
                RequestInvalidate(False)
            End Try
            If _resizeDirty Then
                ScheduleResizeCommit()
            End If
        End Sub
        ''' <summary>
        ''' True only when the control exists, is not disposed and has a window handle, which
        ''' BeginInvoke, Invalidate and Update all need.
        ''' </summary>
        Private Function CanInvokeOnSurface() As Boolean
            If _sk Is Nothing Then Return False
            If _sk.IsDisposed Then Return False
            If Not _sk.IsHandleCreated Then Return False
            Return True
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeat calls do nothing after the first.
            If _disposed Then Exit Sub
            _disposed = True

            Try
                ' Each teardown step has its own Try, so one failure does not skip the rest. The
                ' Tick handler is removed first so no tick runs during teardown.
                RemoveHandler _visualPulseTimer.Tick, AddressOf OnVisualPulseTick
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                category:=DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                memberName:="Dispose",
                sourceFile:="D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                sourceLine:=276)
            End Try

            Try
                _visualPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                category:=DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                memberName:="Dispose",
                sourceFile:="D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                sourceLine:=282)
            End Try

            Try
                _visualPulseTimer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                category:=DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                memberName:="Dispose",
                sourceFile:="D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                sourceLine:=288)
            End Try
            Try
                If _frameScheduler IsNot Nothing Then _frameScheduler.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "HostRuntime.Dispose.FrameScheduler",
                    "Dispose",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\runtime\DRAVOLIOSkiaHostRuntime.vb",
                    296
                )
            End Try


            ' DRAVOLIOSkiaHostRuntime keeps teardown minimal and only releases
            ' what was created here.
        End Sub


    End Class

End Namespace
