' Plays a float's open and close animations by driving a 0-to-1 motion timeline and turning each
' progress value into fade alpha, scale, slide offsets and a transform origin, which are written
' onto the DRAVOLIOFloatLifecycleRecord. RunOpenTransition and RunCloseTransition read the
' presentation from the record's resolved request, build a plan through DRAVOLIOMotionSystem,
' write the starting visual at once and hand frame updates to a timeline runner. When the
' transition is None or the plan's effective duration is zero or less, they instead write the end
' state and call the completion callback directly. The helpers resolve the float key and the
' anchor and bounds rectangles from the request, then pick per-key scale, slide distance and
' origin. Opening clears the record's transition visual when it ends, while closing leaves the
' final state in place.
Imports System
Imports SkiaSharp
Imports ZenleNor.Motion

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' 浮层过渡播放薄编排层。
    ''' 复用 Motion 时间线能力，不自己实现 tick/timer，
    ''' 消费 presentation 产出的 transition policy，
    ''' 将 Motion frame 映射为浮层过渡视觉状态。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatTransitionEngine

        ''' <summary>
        ''' This action is handed to every timeline runner as its frame-request action, and the
        ''' constructor ensures it is never Nothing.
        ''' </summary>
        Private ReadOnly _requestFrame As Action

        ''' <summary>
        ''' A missing callback is replaced with an empty lambda, so timelines still run when nothing
        ''' is asked to redraw.
        ''' </summary>
        Friend Sub New(Optional requestFrame As Action = Nothing)
            If requestFrame Is Nothing Then
                _requestFrame = Sub()
                                End Sub
                Return
            End If

            _requestFrame = requestFrame
        End Sub

        ''' <summary>
        ''' 播放打开过渡。
        ''' - transition=None 时直接完成
        ''' - 使用 presentation.DurationMs / Easing 创建 Motion time plan
        ''' - 每帧将 progress 通过 SetTransitionVisual 写回 record
        ''' </summary>
        Friend Sub RunOpenTransition(record As DRAVOLIOFloatLifecycleRecord, onCompleted As Action)
            ' With no record there is nothing to animate, but the callback still runs so the
            ' caller's flow is not left waiting.
            If record Is Nothing Then
                Complete(onCompleted)
                Return
            End If

            ' The presentation is captured once here, and the lambdas below keep using its flags
            ' for the whole run. ApplyTransitionVisual, however, re-reads the record on every
            ' frame to get the origin, the start scale and the slide distance.
            Dim presentation As DRAVOLIOFloatPresentation = GetPresentation(record)
            Dim plan As DRAVOLIOMotionTransitionPlan = CreateMotionPlan(
                DRAVOLIOMotionTokenId.FloatOpen,
                presentation.DurationMs,
                presentation.Easing)

            ' The skip test uses the plan's EffectiveDurationMs rather than the raw DurationMs.
            ' When it skips, the final visual is written and then cleared, so no override is left
            ' on the record.
            If ShouldCompleteImmediately(presentation.Transition, plan.EffectiveDurationMs) Then
                ApplyTransitionVisual(record, presentation.Transition, 1.0F, True)
                record.ClearTransitionVisual()
                Complete(onCompleted)
                Return
            End If

            ' Writing progress 0 before the runner starts makes the record show the start state
            ' (for example, alpha 0 with Fade) before the first frame arrives.
            ApplyTransitionVisual(record, presentation.Transition, 0.0F, True)

            DRAVOLIOMotionSystem.CreateTimelineRunner(
                record,
                "DRAVOLIOFloatTransitionEngine.Open",
                plan,
                _requestFrame,
                Sub(frame As DRAVOLIOMotionFrame)
                    ' A Nothing frame is ignored rather than treated as progress 0, so the visual
                    ' never jumps back to the start.
                    If frame Is Nothing Then
                        Return
                    End If
                    ApplyTransitionVisual(record, presentation.Transition, frame.Value, True)
                End Sub,
                Sub(frame As DRAVOLIOMotionFrame)
                    ' Forces exactly progress 1 whatever the last frame reported, then clears the
                    ' override, and only after that signals completion.
                    ApplyTransitionVisual(record, presentation.Transition, 1.0F, True)
                    record.ClearTransitionVisual()
                    Complete(onCompleted)
                End Sub).Start()
        End Sub

        ''' <summary>
        ''' 播放关闭过渡。
        ''' </summary>
        Friend Sub RunCloseTransition(record As DRAVOLIOFloatLifecycleRecord, onCompleted As Action)
            If record Is Nothing Then
                Complete(onCompleted)
                Return
            End If

            Dim presentation As DRAVOLIOFloatPresentation = GetPresentation(record)
            ' Closing uses the FloatClose token but the same DurationMs and Easing as opening;
            ' only the flags come from CloseTransition.
            Dim plan As DRAVOLIOMotionTransitionPlan = CreateMotionPlan(
                DRAVOLIOMotionTokenId.FloatClose,
                presentation.DurationMs,
                presentation.Easing)

            ' Unlike the open path, neither exit here clears the transition visual, so the record
            ' keeps its closed state, for example alpha 0 when CloseTransition includes Fade.
            If ShouldCompleteImmediately(presentation.CloseTransition, plan.EffectiveDurationMs) Then
                ApplyTransitionVisual(record, presentation.CloseTransition, 1.0F, False)
                Complete(onCompleted)
                Return
            End If

            ' Progress 0 with isOpening False is the fully present state, so closing starts where
            ' a finished opening left off.
            ApplyTransitionVisual(record, presentation.CloseTransition, 0.0F, False)

            DRAVOLIOMotionSystem.CreateTimelineRunner(
                record,
                "DRAVOLIOFloatTransitionEngine.Close",
                plan,
                _requestFrame,
                Sub(frame As DRAVOLIOMotionFrame)
                    If frame Is Nothing Then
                        Return
                    End If
                    ApplyTransitionVisual(record, presentation.CloseTransition, frame.Value, False)
                End Sub,
                Sub(frame As DRAVOLIOMotionFrame)
                    ApplyTransitionVisual(record, presentation.CloseTransition, 1.0F, False)
                    Complete(onCompleted)
                End Sub).Start()
        End Sub

        ' ============================================================
        ' 私有辅助方法
        ' ============================================================

        Private Shared Function GetPresentation(record As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatPresentation
            ' If the record, ResolvedRequest or Presentation is missing, a newly constructed
            ' default presentation is returned instead of Nothing, so callers can read its fields
            ' without further checks.
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Presentation Is Nothing Then
                Return New DRAVOLIOFloatPresentation()
            End If

            Return record.ResolvedRequest.Presentation
        End Function

        ''' <summary>
        ''' The plan always runs from 0 to 1 and the direction is applied later through isOpening,
        ''' so one plan shape serves both opening and closing.
        ''' </summary>
        Private Shared Function CreateMotionPlan(tokenId As DRAVOLIOMotionTokenId, durationMs As Integer, easing As DRAVOLIOFloatEasing) As DRAVOLIOMotionTransitionPlan
            Return DRAVOLIOMotionSystem.CreateTransitionPlan(
                tokenId,
                0.0F,
                1.0F,
                durationMs,
                ResolveMotionEasing(easing))
        End Function

        ''' <summary>
        ''' Standard, and any value not listed below, maps to the motion system's Standard easing.
        ''' </summary>
        Private Shared Function ResolveMotionEasing(easing As DRAVOLIOFloatEasing) As DRAVOLIOMotionEasing
            Select Case easing
                Case DRAVOLIOFloatEasing.Linear
                    Return DRAVOLIOMotionEasing.Linear
                Case DRAVOLIOFloatEasing.Emphasized
                    Return DRAVOLIOMotionEasing.Emphasized
                Case DRAVOLIOFloatEasing.Decelerate
                    Return DRAVOLIOMotionEasing.Decelerate
                Case DRAVOLIOFloatEasing.Accelerate
                    Return DRAVOLIOMotionEasing.Accelerate
                Case Else
                    Return DRAVOLIOMotionEasing.Standard
            End Select
        End Function

        ''' <summary>
        ''' On the transition side, only the exact None value skips; any other flag combination with
        ''' a positive duration animates.
        ''' </summary>
        Private Shared Function ShouldCompleteImmediately(transition As DRAVOLIOFloatTransitionKind, durationMs As Integer) As Boolean
            If transition = DRAVOLIOFloatTransitionKind.None Then
                Return True
            End If
            If durationMs <= 0 Then
                Return True
            End If
            Return False
        End Function

        Private Shared Sub ApplyTransitionVisual(record As DRAVOLIOFloatLifecycleRecord, transition As DRAVOLIOFloatTransitionKind, progress As Single, isOpening As Boolean)
            If record Is Nothing Then
                Return
            End If

            ' Progress is clamped first, so an overshooting frame value cannot push alpha, scale
            ' or offsets past their end states.
            Dim safeProgress As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
            ' Presence runs 0→1 when opening and 1→0 when closing. For example, a close at
            ' progress 0.25 gives presence 0.75, so with Fade the alpha is 0.75.
            Dim presenceProgress As Single = If(isOpening, safeProgress, 1.0F - safeProgress)

            Dim fadeAlpha As Single = 1.0F
            If HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.Fade) Then
                fadeAlpha = presenceProgress
            End If

            Dim scaleX As Single = 1.0F
            If HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.Scale) Then
                Dim startScale As Single = ResolveStartScale(record)
                ' Interpolates from the key's start scale to 1; a drop-down menu at presence 0.5
                ' gives 0.965 + 0.035 × 0.5 = 0.9825.
                scaleX = startScale + (1.0F - startScale) * presenceProgress
            End If

            Dim offsetX As Single = 0.0F
            Dim offsetY As Single = 0.0F

            Dim slideDistance As Single = ResolveSlideDistancePx(record)
            ' The slide factor is the inverse of presence: opening starts at the full distance and
            ' shrinks to zero, and closing grows back to it. A toast closing at progress 0.4 is
            ' offset 10 × 0.4 = 4 px downward.
            Dim slideFactor As Single = If(isOpening, 1.0F - safeProgress, safeProgress)

            If HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.SlideFromLeft) Then
                offsetX = -slideDistance * slideFactor
            End If
            ' If both horizontal flags are set, this later assignment makes the right slide win.
            ' In the same way, SlideFromBottom wins over SlideFromTop.
            If HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.SlideFromRight) Then
                offsetX = slideDistance * slideFactor
            End If
            If HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.SlideFromTop) Then
                offsetY = -slideDistance * slideFactor
            End If
            If HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.SlideFromBottom) Then
                offsetY = slideDistance * slideFactor
            End If

            Dim origin As SKPoint = ResolveTransitionOriginPx(record)
            ' This stays True while progress is below 1 or any channel differs from identity
            ' beyond its tolerance. At the end of an opening every channel is identity and it
            ' becomes False, but at the end of a fading close the alpha is 0, so it stays True.
            Dim visualPresent As Boolean = safeProgress < 1.0F OrElse fadeAlpha < 0.999F OrElse Math.Abs(scaleX - 1.0F) > 0.0001F OrElse Math.Abs(offsetX) > 0.01F OrElse Math.Abs(offsetY) > 0.01F
            record.SetTransitionVisual(fadeAlpha, scaleX, offsetX, offsetY, visualPresent, origin.X, origin.Y)
        End Sub

        ''' <summary>
        ''' The trimmed key must match exactly. Keys not listed here, such as Popover or the picker
        ''' keys, get 0.98.
        ''' </summary>
        Private Shared Function ResolveStartScale(record As DRAVOLIOFloatLifecycleRecord) As Single
            Dim floatKey As String = ResolveFloatKey(record)

            Select Case floatKey
                Case "DRAVOLIO.DropDownMenu", "DRAVOLIO.ContextMenu", "DRAVOLIO.FileExplorer.ViewModeMenu", "DRAVOLIO.DropDownList"
                    Return 0.965F
                Case "DRAVOLIO.Tooltip", "DRAVOLIO.Toast", "DRAVOLIO.Progress"
                    Return 0.985F
                Case Else
                    Return 0.98F
            End Select
        End Function

        ''' <summary>
        ''' For drop-down keys the distance is 22% of the anchor height, clamped to 6..12 px. A 32
        ''' px anchor gives 7.04, a 20 px anchor gives 4.4 raised to 6, and an 80 px anchor gives
        ''' 17.6 capped at 12. Without an anchor that has area, the distance is 8.
        ''' </summary>
        Private Shared Function ResolveSlideDistancePx(record As DRAVOLIOFloatLifecycleRecord) As Single
            Dim floatKey As String = ResolveFloatKey(record)
            Dim anchorRect As SKRect = ResolveAnchorRectPx(record)

            Select Case floatKey
                Case "DRAVOLIO.DropDownMenu", "DRAVOLIO.FileExplorer.ViewModeMenu", "DRAVOLIO.DropDownList"
                    If HasArea(anchorRect) Then
                        Return Math.Max(6.0F, Math.Min(12.0F, anchorRect.Height * 0.22F))
                    End If
                    Return 8.0F
                Case "DRAVOLIO.Toast"
                    Return 10.0F
                Case Else
                    Return 12.0F
            End Select
        End Function

        Private Shared Function ResolveTransitionOriginPx(record As DRAVOLIOFloatLifecycleRecord) As SKPoint
            Dim presentation As DRAVOLIOFloatPresentation = GetPresentation(record)
            Dim originKind As DRAVOLIOFloatTransitionOriginKind = presentation.TransitionOrigin
            ' Auto is replaced by a concrete kind, chosen from the key or the placement, before
            ' any rectangle is looked at.
            If originKind = DRAVOLIOFloatTransitionOriginKind.[Auto] Then
                originKind = ResolveAutoOriginKind(record, presentation)
            End If

            Dim boundsRect As SKRect = ResolveBoundsRectPx(record)
            Dim anchorRect As SKRect = ResolveAnchorRectPx(record)

            ' Each listed kind returns a point only when its rectangle has area; otherwise control
            ' falls through to the centre fallbacks below. Kinds not listed here, such as
            ' BoundsCenter, BoundsLeftCenter and BoundsRightCenter, also go to those fallbacks.
            Select Case originKind
                Case DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
                    If HasArea(anchorRect) Then
                        Return New SKPoint(anchorRect.Left, anchorRect.Top)
                    End If
                Case DRAVOLIOFloatTransitionOriginKind.AnchorTopCenter
                    If HasArea(anchorRect) Then
                        Return New SKPoint(anchorRect.Left + anchorRect.Width * 0.5F, anchorRect.Top)
                    End If
                Case DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft
                    If HasArea(anchorRect) Then
                        Return New SKPoint(anchorRect.Left, anchorRect.Bottom)
                    End If
                Case DRAVOLIOFloatTransitionOriginKind.AnchorBottomCenter
                    If HasArea(anchorRect) Then
                        Return New SKPoint(anchorRect.Left + anchorRect.Width * 0.5F, anchorRect.Bottom)
                    End If
                Case DRAVOLIOFloatTransitionOriginKind.BoundsTopLeft
                    If HasArea(boundsRect) Then
                        Return New SKPoint(boundsRect.Left, boundsRect.Top)
                    End If
                Case DRAVOLIOFloatTransitionOriginKind.BoundsTopCenter
                    If HasArea(boundsRect) Then
                        Return New SKPoint(boundsRect.Left + boundsRect.Width * 0.5F, boundsRect.Top)
                    End If
                Case DRAVOLIOFloatTransitionOriginKind.BoundsBottomLeft
                    If HasArea(boundsRect) Then
                        Return New SKPoint(boundsRect.Left, boundsRect.Bottom)
                    End If
                Case DRAVOLIOFloatTransitionOriginKind.BoundsBottomCenter
                    If HasArea(boundsRect) Then
                        Return New SKPoint(boundsRect.Left + boundsRect.Width * 0.5F, boundsRect.Bottom)
                    End If
                Case Else
            End Select

            ' The fallbacks try the bounds centre first and then the anchor centre; for example,
            ' bounds (0, 0, 200, 100) give the point (100, 50).
            If HasArea(boundsRect) Then
                Return New SKPoint(boundsRect.Left + boundsRect.Width * 0.5F, boundsRect.Top + boundsRect.Height * 0.5F)
            End If

            If HasArea(anchorRect) Then
                Return New SKPoint(anchorRect.Left + anchorRect.Width * 0.5F, anchorRect.Top + anchorRect.Height * 0.5F)
            End If

            ' When neither rectangle has area, both coordinates of the origin are NaN, and
            ' SetTransitionVisual receives that point.
            Return New SKPoint(Single.NaN, Single.NaN)
        End Function

        Private Shared Function ResolveAutoOriginKind(record As DRAVOLIOFloatLifecycleRecord, presentation As DRAVOLIOFloatPresentation) As DRAVOLIOFloatTransitionOriginKind
            Dim floatKey As String = ResolveFloatKey(record)

            ' A match on the key wins over the presentation's placement.
            Select Case floatKey
                Case "DRAVOLIO.DropDownMenu", "DRAVOLIO.FileExplorer.ViewModeMenu"
                    Return DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft
                Case "DRAVOLIO.ContextMenu"
                    Return DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
                Case "DRAVOLIO.DropDownList"
                    Return DRAVOLIOFloatTransitionOriginKind.BoundsTopCenter
                Case "DRAVOLIO.Toast"
                    Return DRAVOLIOFloatTransitionOriginKind.BoundsBottomCenter
                Case "DRAVOLIO.Tooltip"
                    Return DRAVOLIOFloatTransitionOriginKind.AnchorTopCenter
                Case Else
            End Select

            ' Unmatched keys fall back to the placement: AnchorBelow maps to the anchor's
            ' bottom-left, and AnchorAbove, AnchorLeft and AnchorRight all map to its top-left.
            ' Any other placement gives BoundsCenter.
            If presentation IsNot Nothing Then
                Select Case presentation.Placement
                    Case DRAVOLIOFloatPlacement.AnchorBelow
                        Return DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft
                    Case DRAVOLIOFloatPlacement.AnchorAbove
                        Return DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
                    Case DRAVOLIOFloatPlacement.AnchorLeft
                        Return DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
                    Case DRAVOLIOFloatPlacement.AnchorRight
                        Return DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
                End Select
            End If

            Return DRAVOLIOFloatTransitionOriginKind.BoundsCenter
        End Function

        ''' <summary>
        ''' Descriptor.Key takes precedence over Request.FloatKey, and whitespace-only values count
        ''' as missing. The result is trimmed, and an empty result matches no key branch in the
        ''' callers.
        ''' </summary>
        Private Shared Function ResolveFloatKey(record As DRAVOLIOFloatLifecycleRecord) As String
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing Then
                Return String.Empty
            End If
            If record.ResolvedRequest.Descriptor IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(record.ResolvedRequest.Descriptor.Key) Then
                Return record.ResolvedRequest.Descriptor.Key.Trim()
            End If
            If record.ResolvedRequest.Request IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(record.ResolvedRequest.Request.FloatKey) Then
                Return record.ResolvedRequest.Request.FloatKey.Trim()
            End If
            Return String.Empty
        End Function

        Private Shared Function ResolveAnchorRectPx(record As DRAVOLIOFloatLifecycleRecord) As SKRect
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
                Return SKRect.Empty
            End If
            Return NormalizeRect(record.ResolvedRequest.Request.AnchorRectPx)
        End Function

        ''' <summary>
        ''' InitialBoundsPx is preferred, and AvailableBoundsPx is used only when the normalised
        ''' initial bounds have no area.
        ''' </summary>
        Private Shared Function ResolveBoundsRectPx(record As DRAVOLIOFloatLifecycleRecord) As SKRect
            If record Is Nothing OrElse record.ResolvedRequest Is Nothing OrElse record.ResolvedRequest.Request Is Nothing Then
                Return SKRect.Empty
            End If

            Dim initialBounds As SKRect = NormalizeRect(record.ResolvedRequest.Request.InitialBoundsPx)
            If HasArea(initialBounds) Then
                Return initialBounds
            End If

            Dim availableBounds As SKRect = NormalizeRect(record.ResolvedRequest.Request.AvailableBoundsPx)
            If HasArea(availableBounds) Then
                Return availableBounds
            End If

            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' Orders the edges so that left ≤ right and top ≤ bottom; for example, Left 100, Top 50,
        ''' Right 20, Bottom 10 becomes (20, 10, 100, 50).
        ''' </summary>
        Private Shared Function NormalizeRect(rect As SKRect) As SKRect
            Dim left As Single = Math.Min(rect.Left, rect.Right)
            Dim right As Single = Math.Max(rect.Left, rect.Right)
            Dim top As Single = Math.Min(rect.Top, rect.Bottom)
            Dim bottom As Single = Math.Max(rect.Top, rect.Bottom)

            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' Both sides must exceed half a pixel, so a rectangle 0.5 px wide counts as having no area
        ''' and the callers take their fallback.
        ''' </summary>
        Private Shared Function HasArea(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 0.5F AndAlso rect.Height > 0.5F
        End Function

        ''' <summary>
        ''' Every call here passes a single flag, so this tests whether that bit is set in the
        ''' combined value.
        ''' </summary>
        Private Shared Function HasTransitionFlag(value As DRAVOLIOFloatTransitionKind, flag As DRAVOLIOFloatTransitionKind) As Boolean
            Return (value And flag) = flag
        End Function

        ''' <summary>
        ''' A Nothing callback is allowed. In the early-exit and skip paths, this runs directly
        ''' inside the Run call before it returns.
        ''' </summary>
        Private Shared Sub Complete(onCompleted As Action)
            If onCompleted IsNot Nothing Then
                onCompleted.Invoke()
            End If
        End Sub

    End Class

End Namespace
