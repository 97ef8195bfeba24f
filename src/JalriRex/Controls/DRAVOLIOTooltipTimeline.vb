' Drives a tooltip's show/hide timing, anchor motion and fade from a mutable DRAVOLIOTooltipState,
' with no drawing of its own. A caller invokes Advance repeatedly, for example once per frame.
' Each call compares Date.UtcNow with the stored timer starts, moves the smoothed anchor and the
' opacity a fixed fraction toward their targets, and reports whether anything changed. Progress
' therefore depends entirely on how often Advance is called. The shared helpers give callers the
' same hover-rect hit test, distance and clamping the timeline uses.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Controls
    ''' <summary>
    ''' Pure state machine — no WinForms, no rendering. All timing works off UtcNow.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipTimeline

        ''' <summary>
        ''' Delays are in milliseconds and the tolerances in client pixels. The snap epsilon is the
        ''' distance below which the smoothed anchor jumps straight to its target.
        ''' </summary>
        Public Const HoverDelayMs As Integer = 300
        Public Const HideGraceMs As Integer = 110
        Public Const StickyMoveToleranceClientPx As Single = 10.0F
        Public Const HoverRectInflatePx As Single = 2.0F
        Public Const AnchorSnapEpsilonPx As Single = 0.04F

        ''' <summary>
        ''' Returns True when any visible property changed, so the caller knows to repaint. The
        ''' stages run in a fixed order: force-hide, show timer, hide timer, anchor smoothing,
        ''' opacity, cleanup. Because force-hide runs first, a pending show is cancelled in the same
        ''' call once the anchor leaves the hover rect.
        ''' </summary>
        Public Function Advance(s As DRAVOLIOTooltipState) As Boolean
            If s Is Nothing Then Return False

            Dim repaint = False
            Dim nowUtc = Date.UtcNow

            ' ── Force-hide when the anchor has left the hover rect ─────────
            If s.HasHoverRect AndAlso Not IsPointerInsideHoverRect(s, s.AnchorClientPx) Then
                s.PendingShow = False
                ' State changes only if something is open, opening or still visible, so an already
                ' hidden tooltip does not request a repaint on every call.
                If s.IsOpen OrElse s.TargetOpacity > 0F OrElse s.Opacity > 0.01F Then
                    s.PendingHide = False
                    s.IsOpen = False
                    s.TargetOpacity = 0F
                    repaint = True
                End If
            End If

            ' ── Pending show timer ──────────────────────────────────────────
            If s.PendingShow Then
                ' Example: with PendingShowStartedUtc at 1000 ms, calls at 1200 ms do nothing and
                ' a call at 1300 ms or later opens the tooltip. That call also cancels any pending
                ' hide and publishes PendingShowText as the visible text.
                If (nowUtc - s.PendingShowStartedUtc).TotalMilliseconds >= HoverDelayMs Then
                    s.PendingShow = False
                    s.PendingHide = False
                    s.IsOpen = True
                    s.TargetOpacity = 1.0F
                    s.VisibleText = s.PendingShowText
                    repaint = True
                End If
            End If

            ' ── Pending hide timer ──────────────────────────────────────────
            If s.PendingHide Then
                ' The hide runs only after the grace period. A show that lands first clears
                ' PendingHide, which stops this branch from closing it again.
                If (nowUtc - s.PendingHideStartedUtc).TotalMilliseconds >= HideGraceMs Then
                    s.PendingHide = False
                    s.IsOpen = False
                    s.TargetOpacity = 0.0F
                    repaint = True
                End If
            End If

            ' ── Anchor smoothing ────────────────────────────────────────────
            If s.HasAnchor Then
                Dim dx = s.AnchorClientPx.X - s.SmoothAnchorClientPx.X
                Dim dy = s.AnchorClientPx.Y - s.SmoothAnchorClientPx.Y
                ' Moves 20% of the remaining gap per call. Example: a 10 px gap closes by 2, then
                ' 1.6, then 1.28, and so on, until both axes are within 0.04 px; the next branch
                ' then snaps exactly onto the anchor.
                If Math.Abs(dx) > AnchorSnapEpsilonPx OrElse Math.Abs(dy) > AnchorSnapEpsilonPx Then
                    s.SmoothAnchorClientPx.X += dx * 0.2F
                    s.SmoothAnchorClientPx.Y += dy * 0.2F
                    repaint = True
                ElseIf s.SmoothAnchorClientPx.X <> s.AnchorClientPx.X OrElse
                    s.SmoothAnchorClientPx.Y <> s.AnchorClientPx.Y Then
                    s.SmoothAnchorClientPx = s.AnchorClientPx
                    repaint = True
                End If
            End If

            ' ── Opacity interpolation ───────────────────────────────────────
            Dim opacityDelta = s.TargetOpacity - s.Opacity
            ' Uses the same 20% easing. Fading in from 0 gives 0.2, 0.36, 0.488 and so on; once
            ' the gap is 0.01 or less, the else branch sets the exact target.
            If Math.Abs(opacityDelta) > 0.01F Then
                s.Opacity += opacityDelta * 0.2F
                repaint = True
            ElseIf s.Opacity <> s.TargetOpacity Then
                s.Opacity = s.TargetOpacity
                repaint = True
            End If

            ' ── Final cleanup ───────────────────────────────────────────────
            If s.Opacity <= 0.001F AndAlso s.TargetOpacity <= 0.0F Then
                If s.Opacity <> 0.0F Then
                    s.Opacity = 0.0F
                    repaint = True
                End If
                ' Visible text is cleared only after the fade-out has fully finished, so the text
                ' stays on screen while it fades.
                If Not String.IsNullOrEmpty(s.VisibleText) Then
                    s.VisibleText = String.Empty
                    repaint = True
                End If
            End If

            Return repaint
        End Function

        Public Shared Function IsPointerInsideHoverRect(s As DRAVOLIOTooltipState,
                                                         pt As SKPoint) As Boolean
            If s Is Nothing Then Return False
            ' A state without a hover rect imposes no restriction, so every point counts as
            ' inside. An empty rect instead rejects every point.
            If Not s.HasHoverRect Then Return True
            If s.HoverRectClientPx.IsEmpty Then Return False
            ' Grows each edge by 2 px. Example: a rect from 10 to 50 on X accepts points from 8 to
            ' 52, which absorbs jitter at the border.
            Dim inflated As New SKRect(
                s.HoverRectClientPx.Left - HoverRectInflatePx,
                s.HoverRectClientPx.Top - HoverRectInflatePx,
                s.HoverRectClientPx.Right + HoverRectInflatePx,
                s.HoverRectClientPx.Bottom + HoverRectInflatePx)
            Return inflated.Contains(pt)
        End Function

        Public Shared Function Distance(a As SKPoint, b As SKPoint) As Single
            Dim dx = a.X - b.X
            Dim dy = a.Y - b.Y
            Return CSng(Math.Sqrt(dx * dx + dy * dy))
        End Function

        Public Shared Function Clamp01(v As Single) As Single
            ' Non-finite input maps to 0 instead of propagating through later arithmetic.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            Return Math.Max(0.0F, Math.Min(1.0F, v))
        End Function

    End Class
End Namespace
