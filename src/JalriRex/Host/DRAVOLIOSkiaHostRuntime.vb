' Coordinates repainting and device rebuilds for an SKGLControl surface. A resize rebuilds only
' when the client size really changed and raises a resize flag. It then posts a delegate that
' clears the flag and calls the external invalidate callback, and a token makes sure only the
' newest resize in a burst does so. Non-urgent invalidations are merged through a pending flag and
' BeginInvoke, so several requests made before the message loop runs produce one Invalidate. An
' optional 250 ms Windows Forms timer keeps requesting such merged invalidations, and each path
' that posts or invalidates first checks that the control has a handle and is not disposed.
Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports JalriRex.Diagnostics

Namespace JalriRex.Host
    ''' <summary>
    ''' إدارة دورة رسم DRAVOLIOSkiaHost:
    ''' - Resize + RebuildDevice coalescing
    ''' - InvalidateCoalesced
    ''' - RebuildIfNeeded و ResizePulse
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostRuntime
        Implements IDisposable

        ''' <summary>
        ''' The surface that is invalidated and posted to; nothing here disposes it, so its lifetime
        ''' belongs to the caller.
        ''' </summary>
        Private ReadOnly _sk As SkiaSharp.Views.Desktop.SKGLControl
        Private ReadOnly _rebuildAction As Action
        ''' <summary>
        ''' Called from the posted resize delegate only when that delegate belongs to the newest
        ''' resize.
        ''' </summary>
        Private ReadOnly _requestInvalidateExternal As Action
        Private ReadOnly _onResizeBegin As Action

        ''' <summary>
        ''' True while a merged invalidation is queued; further non-immediate requests return early
        ''' until the queued delegate clears it.
        ''' </summary>
        Private _invalidatePending As Boolean
        Private _resizePulse As Boolean
        ''' <summary>
        ''' Incremented on each OnResize; each posted delegate compares its captured copy with this
        ''' value to learn whether a later resize has superseded it.
        ''' </summary>
        Private _resizePulseToken As Integer
        Private ReadOnly _visualPulseTimer As New Timer()
        Private _visualPulseEnabled As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' Both start at -1, so the first RebuildIfNeeded with a positive size always counts as
        ''' changed.
        ''' </summary>
        Private _lastClientW As Integer = -1
        Private _lastClientH As Integer = -1
        Public Sub New(sk As SkiaSharp.Views.Desktop.SKGLControl,
                       rebuildAction As Action,
                       requestInvalidateExternal As Action,
                       Optional onResizeBegin As Action = Nothing)

            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If rebuildAction Is Nothing Then Throw New ArgumentNullException(NameOf(rebuildAction))
            If requestInvalidateExternal Is Nothing Then Throw New ArgumentNullException(NameOf(requestInvalidateExternal))

            _sk = sk
            _rebuildAction = rebuildAction
            _requestInvalidateExternal = requestInvalidateExternal
            _onResizeBegin = onResizeBegin

            ' The interval is in milliseconds, so while enabled the pulse asks for about four
            ' repaints per second.
            _visualPulseTimer.Interval = 250
            AddHandler _visualPulseTimer.Tick, AddressOf OnVisualPulseTick
        End Sub

        Public Sub StartVisualPulse()
            If _disposed Then Exit Sub
            If Not CanInvokeOnSurface() Then Exit Sub
            If _visualPulseEnabled Then Exit Sub

            _visualPulseEnabled = True
            _visualPulseTimer.Start()
        End Sub

        Public Sub StopVisualPulse()
            _visualPulseEnabled = False

            Try
                _visualPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "StopVisualPulse")
            End Try
        End Sub

        Private Sub OnVisualPulseTick(sender As Object, e As EventArgs)
            If _disposed Then Exit Sub

            ' Handles a tick that arrives after the flag was cleared by stopping the timer again.
            If Not _visualPulseEnabled Then
                StopVisualPulse()
                Exit Sub
            End If

            If Not CanInvokeOnSurface() Then Exit Sub

            ' Uses the merged path, so a tick that lands while another invalidation is already
            ' queued adds no extra paint.
            RequestInvalidate(False)
        End Sub

        Public ReadOnly Property ResizePulse As Boolean
            Get
                Return _resizePulse
            End Get
        End Property

        ' -------------------------------------------------
        ' Invalidation
        ' -------------------------------------------------
        Public Sub InvalidateNow()
            If Not CanInvokeOnSurface() Then Exit Sub
            _sk.Invalidate()
        End Sub

        ''' <summary>
        ''' Immediate interactions invalidate synchronously; otherwise requests merge, so three
        ''' calls before the message loop runs set the flag once, post one delegate and yield one
        ''' Invalidate.
        ''' </summary>
        Public Sub RequestInvalidate(isImmediateInteraction As Boolean)
            If Not CanInvokeOnSurface() Then Exit Sub

            If isImmediateInteraction Then
                InvalidateNow()
                Exit Sub
            End If

            If _invalidatePending Then Exit Sub
            _invalidatePending = True

            Try
                _sk.BeginInvoke(
                New MethodInvoker(
                Sub()
                    ' The flag is cleared first, so any request made after this point queues a
                    ' fresh delegate instead of being dropped.
                    _invalidatePending = False
                    If CanInvokeOnSurface() Then
                        _sk.Invalidate()
                    End If
                End Sub
            ))
            Catch
                ' If posting fails, the flag is reset so later requests are not blocked, and the
                ' surface is invalidated directly instead.
                _invalidatePending = False
                InvalidateNow()
            End Try
        End Sub

        ' -------------------------------------------------
        ' RebuildIfNeeded  (coalescing آمن)
        ' -------------------------------------------------
        Public Sub RebuildIfNeeded(force As Boolean)
            If _sk Is Nothing OrElse _sk.IsDisposed Then Exit Sub
            Dim w = _sk.ClientSize.Width
            Dim h = _sk.ClientSize.Height
            ' Zero or negative sizes are skipped without touching the stored size, so the next
            ' positive size is compared with the last real one.
            If w <= 0 OrElse h <= 0 Then Exit Sub

            ' Example: stored 800x600, a new 800x600 and force False give no rebuild; 801x600, or
            ' force True, rebuilds.
            Dim changed =
            force OrElse
            w <> _lastClientW OrElse
            h <> _lastClientH

            If Not changed Then Exit Sub

            ' The size is stored before the action runs, so if the action throws, the same size is
            ' not rebuilt again unless force is passed.
            _lastClientW = w
            _lastClientH = h

            _rebuildAction.Invoke()
        End Sub

        ' -------------------------------------------------
        ' Resize
        ' -------------------------------------------------
        Public Sub OnResize()
            If _sk Is Nothing OrElse _sk.IsDisposed Then Exit Sub

            ' ResizePulse stays True from here until the delegate posted by the newest resize
            ' runs.
            _resizePulse = True
            _resizePulseToken += 1
            Dim resizeToken = _resizePulseToken

            _onResizeBegin?.Invoke()

            RebuildIfNeeded(False)

            Try
                ' Without a handle nothing can be posted, so the pulse ends at once.
                If Not CanInvokeOnSurface() Then
                    _resizePulse = False
                    Exit Sub
                End If

                _sk.BeginInvoke(
                    New MethodInvoker(
                    Sub()
                        If Not CanInvokeOnSurface() Then
                            Return
                        End If

                        ' Example: resizes with tokens 5, 6 and 7 each post a delegate; those
                        ' holding 5 and 6 see 7 and return, and only the last clears the pulse and
                        ' calls the external callback.
                        If resizeToken <> _resizePulseToken Then
                            Return
                        End If

                        _resizePulse = False
                        _requestInvalidateExternal.Invoke()
                    End Sub
                ))
            Catch
                ' Only the newest resize may clear the flag; this fallback uses the internal
                ' merged invalidate rather than the external callback.
                If resizeToken = _resizePulseToken Then
                    _resizePulse = False
                End If
                RequestInvalidate(False)
            End Try
        End Sub

        ''' <summary>
        ''' BeginInvoke needs a created window handle, so every post and invalidate is gated on this
        ''' check.
        ''' </summary>
        Private Function CanInvokeOnSurface() As Boolean
            If _sk Is Nothing Then Return False
            If _sk.IsDisposed Then Return False
            If Not _sk.IsHandleCreated Then Return False
            Return True
        End Function

        ' -------------------------------------------------
        ' Dispose
        ' -------------------------------------------------
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            ' The Tick handler is removed before the timer stops, and each step has its own Try so
            ' one failure does not skip the rest.
            Try
                RemoveHandler _visualPulseTimer.Tick, AddressOf OnVisualPulseTick
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try

            Try
                _visualPulseTimer.Stop()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try

            Try
                _visualPulseTimer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try

        End Sub

    End Class
End Namespace
