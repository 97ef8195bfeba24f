' Advances a tooltip's DRAVOLIOTooltipState one tick at a time. It cancels display when the anchor
' leaves the hover rect, completes pending show and hide requests once their delays pass, eases
' the drawn anchor toward the target anchor, and eases opacity toward its target. Steps run in a
' fixed order within each Advance call, and the return value tells the caller whether anything
' visible changed. Other code sets the pending flags, start times and anchors; this class only
' reads the clock and moves the state forward.
Imports System.Math
Imports ZenleNor.Motion
Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.Controls
    ''' <summary>
    ''' Internal timeline engine that owns hover/show/hide decisions, pending state
    ''' transitions, and overlay animation progression for DRAVOLIOTooltip.
    ''' 
    ''' This class should NOT perform layout/rendering itself. It only advances state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipTimeline

        ''' <summary>
        ''' Delay, grace and inflate values are passed through DRAVOLIOTooltipVisualPolicy before
        ''' use, so the effective amounts may differ from these constants.
        ''' </summary>
        Friend Const HoverDelayMs As Integer = 300
        Friend Const HideGraceMs As Integer = 110
        Friend Const StickyMoveToleranceClientPx As Single = 10.0F
        Friend Const HoverRectInflatePx As Single = 2.0F
        Friend Const AnchorSnapEpsilonPx As Single = 0.04F
        ''' <summary>
        ''' Advances the tooltip state machine by one animation/update tick.
        ''' Returns true if visual state changed and a repaint is needed.
        ''' </summary>
        Friend Function Advance(s As DRAVOLIOTooltipState,
                                deltaMs As Integer) As Boolean
            If s Is Nothing Then Return False

            Dim changed = False
            Dim now = DateTime.UtcNow
            Dim normalizedDeltaMs = DRAVOLIOMotionSystem.NormalizeFrameDeltaMs(deltaMs)

            ' The check uses the target anchor, not the smoothed one. Leaving the inflated hover
            ' rect cancels a pending show and starts fading out at once, skipping the hide grace
            ' period; step 4 then lowers the opacity.
            If s.HasHoverRect AndAlso
               Not IsPointerInsideHoverRect(s, s.AnchorClientPx) Then
                s.PendingShow = False
                If s.IsOpen OrElse
                   s.TargetOpacity > 0.0F OrElse
                   s.Opacity > 0.01F Then
                    s.PendingHide = False
                    s.IsOpen = False
                    s.TargetOpacity = 0.0F
                    changed = True
                End If
            End If

            ' ----------------------------------------------------------------------------------------------
            ' 1. Pending show
            ' ----------------------------------------------------------------------------------------------
            If s.PendingShow Then
                ' Elapsed time is wall-clock UTC, not the summed deltaMs, so a show completes on
                ' the first tick after the delay however irregular the ticks are. The text is
                ' copied into VisibleText only at this point.
                If (now - s.PendingShowStartedUtc).TotalMilliseconds >=
                   DRAVOLIOTooltipVisualPolicy.NormalizeHoverDelayMs(HoverDelayMs) Then
                    s.PendingShow = False
                    ' Clearing PendingHide keeps step 2 from closing the tooltip in the same tick
                    ' it opened.
                    s.PendingHide = False
                    s.IsOpen = True
                    s.TargetOpacity = 1.0F
                    s.VisibleText = s.PendingShowText
                    changed = True
                End If
            End If

            ' ----------------------------------------------------------------------------------------------
            ' 2. Pending hide
            ' ----------------------------------------------------------------------------------------------
            If s.PendingHide Then
                If (now - s.PendingHideStartedUtc).TotalMilliseconds >=
                   DRAVOLIOTooltipVisualPolicy.NormalizeHideGraceMs(HideGraceMs) Then
                    s.PendingHide = False
                    s.IsOpen = False
                    s.TargetOpacity = 0.0F
                    changed = True
                End If
            End If

            ' ----------------------------------------------------------------------------------------------
            ' 3. Smooth anchor continuously toward current hover anchor.
            ' ----------------------------------------------------------------------------------------------
            If s.HasAnchor Then
                Dim dx = s.AnchorClientPx.X - s.SmoothAnchorClientPx.X
                Dim dy = s.AnchorClientPx.Y - s.SmoothAnchorClientPx.Y

                ' Each tick moves a fraction k of the remaining distance, easing out. Example: 10
                ' px away with k 0.25 moves 2.5 px, leaving 7.5. Within 0.04 px on both axes it
                ' snaps exactly to the target, so the approach ends.
                If Abs(dx) > AnchorSnapEpsilonPx OrElse Abs(dy) > AnchorSnapEpsilonPx Then
                    Dim k = DRAVOLIOMotionSystem.ResolveFrameProgress(
                                DRAVOLIOMotionTokenId.ValueChange,
                                normalizedDeltaMs)
                    s.SmoothAnchorClientPx.X += dx * k
                    s.SmoothAnchorClientPx.Y += dy * k
                    changed = True
                ElseIf s.SmoothAnchorClientPx.X <> s.AnchorClientPx.X OrElse
                       s.SmoothAnchorClientPx.Y <> s.AnchorClientPx.Y Then
                    s.SmoothAnchorClientPx = s.AnchorClientPx
                    changed = True
                End If
            End If

            ' ----------------------------------------------------------------------------------------------
            ' 4. Animate opacity; smoothly chase current the target
            ' ----------------------------------------------------------------------------------------------
            Dim dOpacity = s.TargetOpacity - s.Opacity
            If Abs(dOpacity) > 0.01F Then
                ' Fading in uses the MenuOpen motion token and fading out uses MenuClose; once the
                ' gap is 0.01 or less, the value snaps to the target.
                Dim k = DRAVOLIOMotionSystem.ResolveFrameProgress(
                            If(s.TargetOpacity >= s.Opacity,
                               DRAVOLIOMotionTokenId.MenuOpen,
                               DRAVOLIOMotionTokenId.MenuClose),
                            normalizedDeltaMs)
                s.Opacity += dOpacity * k
                changed = True
            ElseIf s.Opacity <> s.TargetOpacity Then
                s.Opacity = s.TargetOpacity
                changed = True
            End If

            ' -------------------------------------------------------------------------
            ' If opacity reached absolute zero get the tooltip object to pristine clean state.
            ' -------------------------------------------------------------------------
            If s.Opacity <= 0.001F AndAlso s.TargetOpacity <= 0.0F Then
                ' Once fully faded with a zero target, opacity is forced to exactly 0 and
                ' VisibleText is cleared, so GetRenderedTooltipText then returns only pending
                ' text.
                If s.Opacity <> 0.0F Then
                    s.Opacity = 0.0F
                    changed = True
                End If

                If s.VisibleText IsNot Nothing AndAlso s.VisibleText.Length > 0 Then
                    s.VisibleText = String.Empty
                    changed = True
                End If
            End If

            Return changed
        End Function


        Friend Shared Function IsPointerInsideHoverRect(s As DRAVOLIOTooltipState,
                                                        pt As SKPoint) As Boolean
            If s Is Nothing Then Return False
            ' No hover rect means no constraint, so every point counts as inside; an empty rect
            ' with the flag set counts as outside.
            If Not s.HasHoverRect Then Return True
            If s.HoverRectClientPx.IsEmpty Then Return False

            ' The rect grows by the policy-resolved inflate amount on every side before the
            ' containment test.
            Dim rect As New SKRect(
                s.HoverRectClientPx.Left - DRAVOLIOTooltipVisualPolicy.ResolveHoverRectInflatePx(HoverRectInflatePx),
                s.HoverRectClientPx.Top - DRAVOLIOTooltipVisualPolicy.ResolveHoverRectInflatePx(HoverRectInflatePx),
                s.HoverRectClientPx.Right + DRAVOLIOTooltipVisualPolicy.ResolveHoverRectInflatePx(HoverRectInflatePx),
                s.HoverRectClientPx.Bottom + DRAVOLIOTooltipVisualPolicy.ResolveHoverRectInflatePx(HoverRectInflatePx))

            Return rect.Contains(pt)
        End Function

        Friend Shared Function Distance(a As SKPoint,
                                        b As SKPoint) As Single
            ' Straight-line distance between the two points.
            Dim dx = a.X - b.X
            Dim dy = a.Y - b.Y
            Return CSng(Sqrt(dx * dx + dy * dy))
        End Function

    End Class
End Namespace
